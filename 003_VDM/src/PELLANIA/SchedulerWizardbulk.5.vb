' Keeps the bulk scheduler form's export settings and two script memos in step with the user's
' edits. Each EditValueChanged handler copies a date format, export location or file name from its
' editor into the Summary or Pivot settings of ASJob. It then rebuilds that section's file-name
' preview label from the updated settings through ASJob.CreateFileName. Pressing the mouse in the
' PowerShell or command memo records it as the target field, and the toolbar buttons insert a
' placeholder token at that memo's caret. Token insertion therefore has an effect only after one
' of the two memos has been clicked.
Namespace PELLANIA
Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Target memo for the token buttons. It holds whichever of TxtPowerShellText or TxtCommandText
    ''' last got a mouse press, and it starts as Nothing. While it is Nothing, each insert handler
    ''' fails inside its Try and leaves both memos unchanged.
    ''' </summary>
    Private txtcurrentfield As DevExpress.XtraEditors.MemoEdit

    Friend WithEvents TxtSummaryDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LblSummaryFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblPivotFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtPowerShellText As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents TxtCommandText As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents TxtSummaryExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtSummaryFileName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtPivotExportLocation As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents TxtPivotFileName As DevExpress.XtraEditors.ComboBoxEdit

    ''' <summary>
    ''' Stores the new summary date format, then refreshes the summary preview. The value is written
    ''' to ASJob before CreateFileName runs, so the preview combines the new format with the file
    ''' name, location, date flags and date value already in ASJob.Summary. Swapping the two steps
    ''' would show the previous format. A DBNull edit value skips both steps, so the setting and the
    ''' preview keep their old values. Nothing is not DBNull, so it passes the check.
    ''' </summary>
    Private Sub TxtSummaryDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtSummaryDateFormat.EditValueChanged
        If Not IsDBNull(TxtSummaryDateFormat.EditValue) Then
            ASJob.Summary.DateFormat = TxtSummaryDateFormat.EditValue
            ' The sixth argument is an empty string in every preview call in this file.
            LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Pivot counterpart of the handler above. It writes only ASJob.Pivot and LblPivotFilePreview,
    ''' so the summary and pivot previews change independently of each other.
    ''' </summary>
    Private Sub TxtPivotDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtPivotDateFormat.EditValueChanged
        If Not IsDBNull(TxtPivotDateFormat.EditValue) Then
            ASJob.Pivot.DateFormat = TxtPivotDateFormat.EditValue
            LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Follows the same write-then-preview order. Whatever the combo box holds, typed or picked, is
    ''' assigned to ExportLocation without any checking in this handler.
    ''' </summary>
    Private Sub TxtSummaryExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtSummaryExportLocation.EditValueChanged
        If Not IsDBNull(TxtSummaryExportLocation.EditValue) Then
            ASJob.Summary.ExportLocation = TxtSummaryExportLocation.EditValue
            LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Pivot location edits update ASJob.Pivot first, then rebuild the pivot preview from all of
    ''' ASJob.Pivot's current values.
    ''' </summary>
    Private Sub TxtPivotExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtPivotExportLocation.EditValueChanged
        If Not IsDBNull(TxtPivotExportLocation.EditValue) Then
            ASJob.Pivot.ExportLocation = TxtPivotExportLocation.EditValue
            LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the pivot preview from the new file name plus the location, date flags, format and
    ''' date value already stored, so earlier edits to those fields still show.
    ''' </summary>
    Private Sub TxtPivotFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtPivotFileName.EditValueChanged
        If Not IsDBNull(TxtPivotFileName.EditValue) Then
            ASJob.Pivot.FileName = TxtPivotFileName.EditValue
            LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' Summary file-name edits refresh only LblSummaryFilePreview. The pivot label is untouched
    ''' even though both previews come from the same CreateFileName routine.
    ''' </summary>
    Private Sub TxtSummaryFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtSummaryFileName.EditValueChanged
        If Not IsDBNull(TxtSummaryFileName.EditValue) Then
            ASJob.Summary.FileName = TxtSummaryFileName.EditValue
            LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
        End If
    End Sub

    ''' <summary>
    ''' A mouse press, not keyboard focus, selects the target. Tabbing into this memo leaves the
    ''' previously clicked memo as the target for the token buttons.
    ''' </summary>
    Private Sub TxtPowerShellText_MouseDown(sender As Object, e As MouseEventArgs) Handles TxtPowerShellText.MouseDown
        txtcurrentfield = TxtPowerShellText
    End Sub

    ''' <summary>
    ''' Makes the command memo the target, so later token buttons insert here until the PowerShell
    ''' memo is clicked again.
    ''' </summary>
    Private Sub TxtCommandText_MouseDown(sender As Object, e As MouseEventArgs) Handles TxtCommandText.MouseDown
        txtcurrentfield = TxtCommandText
    End Sub

    ''' <summary>
    ''' Inserts ##N## at the caret of the last clicked memo by rebuilding its whole Text.
    ''' String.Insert adds text without replacing any selection, so selected text ends up after the
    ''' token. For example, "copy  out" with SelectionStart 5 becomes "copy ##N## out". Any
    ''' exception, such as the target still being Nothing, is caught and dropped, and the text stays
    ''' as it was.
    ''' </summary>
    Private Sub BtnDetailsFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsCSVFullName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##N##")
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Inserts ##FP## the same way. In an empty memo with the caret at 0, the result is just
    ''' "##FP##".
    ''' </summary>
    Private Sub BtnDetailsCSVFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsCSVFilePath.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FP##")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inserts ##FN##. Clicking twice inserts the token twice, because nothing checks whether it is
    ''' already present.
    ''' </summary>
    Private Sub BtnDetailsCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsCSVFileName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FN##")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The DOCX buttons insert the same tokens as the CSV ones. The token depends only on whether
    ''' the button is for full name, file path or file name, not on the export format.
    ''' </summary>
    Private Sub BtnDetailsDOCXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsDOCXFullName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##N##")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsDOCXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsDOCXFilePath.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FP##")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsDOCXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsDOCXFileName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FN##")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The HTML full-name button inserts ##N##, like its CSV and DOCX counterparts.
    ''' </summary>
    Private Sub BtnDetailsHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsHTMLFullName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##N##")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsHTMLFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsHTMLFilePath.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FP##")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsHTMLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsHTMLFileName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FN##")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The image buttons follow the same mapping: full name ##N##, file path ##FP##, file name
    ''' ##FN##.
    ''' </summary>
    Private Sub BtnDetailsImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsImageFullName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##N##")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsImageFilePath.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FP##")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsImageFileName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FN##")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The MHT buttons repeat the mapping, so a memo edited through MHT buttons gets the same
    ''' tokens as through any other format.
    ''' </summary>
    Private Sub BtnDetailsMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsMHTFullName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##N##")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsMHTFilePath.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FP##")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsMHTFileName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FN##")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The PDF full-path button inserts ##N##, the token that the other formats' full-name buttons
    ''' insert, not ##FP##.
    ''' </summary>
    Private Sub BtnDetailsPDFFullPath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsPDFFullPath.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##N##")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The PDF file-path button inserts ##FP##, unlike the full-path button above, so the two PDF
    ''' path buttons produce different tokens.
    ''' </summary>
    Private Sub BtnDetailsPDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsPDFFilePath.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FP##")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsPDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsPDFFileName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FN##")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsRTFFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsRTFFullName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##N##")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsRTFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsRTFFilePath.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FP##")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The RTF file-name handler inserts ##FN##, the same as the other file-name buttons.
    ''' </summary>
    Private Sub BtnDetailsRTFLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsRTFLFileName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FN##")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The plain-text buttons use the same three tokens and the same swallow-on-error insertion.
    ''' </summary>
    Private Sub BtnDetailsTextFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsTextFullName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##N##")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsTextFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsTextFilePath.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FP##")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsTextFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsTextFileName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FN##")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The XLS full-name button inserts ##N##. Like every handler here, it writes into the shared
    ''' target memo, not into a field tied to the XLS format.
    ''' </summary>
    Private Sub BtnDetailsXLSFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSFullName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##N##")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsXLSFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSFilePath.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FP##")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnDetailsXLSFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSFileName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FN##")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' XLSX has handlers here only for the file-name and file-path tokens. This one inserts ##FN##.
    ''' </summary>
    Private Sub BtnDetailsXLSXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSXFileName.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FN##")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inserts ##FP## at the target's caret. With a caret at 3 in "abcdef", the result is
    ''' "abc##FP##def".
    ''' </summary>
    Private Sub BtnDetailsXLSXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsXLSXFilePath.ItemClick
        Try
            txtcurrentfield.Text = txtcurrentfield.Text.Insert(txtcurrentfield.SelectionStart, "##FP##")
        Catch ex As Exception
        End Try
    End Sub


End Class
End Namespace
