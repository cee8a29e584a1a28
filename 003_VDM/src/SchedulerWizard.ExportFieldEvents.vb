' Keeps the job held in ASJob in step with the wizard's editors, lets the user reorder LstControls
' by dragging, and inserts fixed tokens into two script editors. Each file-name, location or
' date-format editor writes its value into one section of ASJob and rebuilds that section's
' preview label through ASJob.CreateFileName, and most sections then test the preview with
' Path.GetFullPath. MouseDown stores MouseDownPos for MouseMove, which starts a drag whose data is
' the pressed row's index as text, read back by DragOver and DragDrop. A MouseDown on either
' script editor sets SelectedTXTEdit, which every token button then edits.
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Stores the new Details folder and refreshes the Details preview, which joins the folder with
    ''' the stored file name and date settings, so the preview always reflects all Details fields,
    ''' not just this editor.
    ''' </summary>
    Private Sub TxtDetailsExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtDetailsExportLocation.EditValueChanged
        ' The warning is hidden first so that it reflects only the newest text; if the value is
        ' DBNull it stays hidden and nothing else changes.
        LblInvalidCharsDetails.Visible = False
        ' A DBNull value is skipped, so ASJob keeps its previous location and the preview keeps
        ' its previous text.
        If Not IsDBNull(TxtDetailsExportLocation.EditValue) Then
            ASJob.Details.ExportLocation = TxtDetailsExportLocation.EditValue
            ' The empty string is passed in the sixth argument position, and the section's own
            ' DateValue is passed last.
            LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", ASJob.Details.DateValue)
            Try
                ' GetFullPath only checks that the preview text can form a path; it does not touch
                ' the disk, so a folder that does not exist yet still passes. Its result is
                ' discarded because only a thrown exception matters.
                System.IO.Path.GetFullPath(LblDetailsFilePreview.Text)
            Catch ex As Exception
                ' Any exception from the check, whatever its cause, shows the Details warning; the
                ' preview text and the stored value are kept as typed.
                LblInvalidCharsDetails.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same steps as the Details location handler, but the new value goes to Details.FileName. Both
    ''' handlers share one preview and one warning label, so editing either one rechecks the whole
    ''' combined path.
    ''' </summary>
    Private Sub TxtDetailsFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtDetailsFileName.EditValueChanged
        LblInvalidCharsDetails.Visible = False
        If Not IsDBNull(TxtDetailsFileName.EditValue) Then
            ASJob.Details.FileName = TxtDetailsFileName.EditValue
            LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", ASJob.Details.DateValue)
            Try
                System.IO.Path.GetFullPath(LblDetailsFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsDetails.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Combined-export handlers update the job and the preview but do not run the path check or
    ''' touch any warning label. They also pass an empty string as the last argument, where the
    ''' other sections pass their DateValue.
    ''' </summary>
    Private Sub TxtCombinedDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtCombinedDateFormat.EditValueChanged
        If Not IsDBNull(TxtCombinedDateFormat.EditValue) Then
            ASJob.CombinedExport.DateFormat = TxtCombinedDateFormat.EditValue
            LblCombinedFilePreview.Text = ASJob.CreateFileName(ASJob.CombinedExport.FileName, ASJob.CombinedExport.ExportLocation, ASJob.CombinedExport.AddDateBefore, ASJob.CombinedExport.AddDateAfter, ASJob.CombinedExport.DateFormat, "", "")
        End If
    End Sub

    ''' <summary>
    ''' Stores the combined-export folder and rebuilds the combined preview from the stored name,
    ''' folder and date settings.
    ''' </summary>
    Private Sub TxtCombinedExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtCombinedExportLocation.EditValueChanged
        If Not IsDBNull(TxtCombinedExportLocation.EditValue) Then
            ASJob.CombinedExport.ExportLocation = TxtCombinedExportLocation.EditValue
            LblCombinedFilePreview.Text = ASJob.CreateFileName(ASJob.CombinedExport.FileName, ASJob.CombinedExport.ExportLocation, ASJob.CombinedExport.AddDateBefore, ASJob.CombinedExport.AddDateAfter, ASJob.CombinedExport.DateFormat, "", "")
        End If
    End Sub

    ''' <summary>
    ''' Stores the combined-export file name; a DBNull value leaves both the job and the preview
    ''' unchanged.
    ''' </summary>
    Private Sub TxtCombinedFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtCombinedFileName.EditValueChanged
        If Not IsDBNull(TxtCombinedFileName.EditValue) Then
            ASJob.CombinedExport.FileName = TxtCombinedFileName.EditValue
            LblCombinedFilePreview.Text = ASJob.CreateFileName(ASJob.CombinedExport.FileName, ASJob.CombinedExport.ExportLocation, ASJob.CombinedExport.AddDateBefore, ASJob.CombinedExport.AddDateAfter, ASJob.CombinedExport.DateFormat, "", "")
        End If
    End Sub

    ''' <summary>
    ''' Moves the dragged row to the row it was dropped on. For example, with rows A,B,C,D,E,
    ''' dragging A (index 0) onto D (index 3) removes A, giving B,C,D,E, then inserts A at 3, giving
    ''' B,C,D,A,E, so a row dragged downward lands just after its target. Dragging D (3) onto B (1)
    ''' gives A,D,B,C,E, so a row dragged upward takes the target's place.
    ''' </summary>
    Private Sub LstControls_DragDrop(sender As Object, e As DragEventArgs) Handles LstControls.DragDrop
        Try

            ' ReturnView is called on every drop, before the data is checked and whether or not
            ' any row moves.
            RunInfo.ReturnView()

            If e.Data.GetDataPresent(DataFormats.Text) = True Then

                ' The text written by MouseMove is turned back into an Integer here; any exception
                ' from this or later steps is caught below, and the list keeps its order.
                Dim FromIdx As Integer = e.Data.GetData(DataFormats.Text)
                ' Drop coordinates arrive in screen space, so they are converted to list
                ' coordinates before the hit test.
                Dim Idx As Integer = Me.LstControls.IndexFromPoint(Me.LstControls.PointToClient(New Point(e.X, e.Y)))

                ' A drop on empty space below the last row gives NoMatches, and nothing moves.
                If Idx <> System.Windows.Forms.ListBox.NoMatches Then
                    Dim obj As Object = LstControls.Items(FromIdx)
                    ' Removing by object rather than by index takes out the first matching item,
                    ' which is the dragged row only while item values are distinct.
                    LstControls.Items.Remove(obj)
                    LstControls.Items.Insert(Idx, obj)
                    ' Selects the moved row at its new index so that the user can see where it
                    ' went.
                    LstControls.SetSelected(Idx, True)
                End If


            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Every drag that enters the list is offered as a move, whatever data it carries.
    ''' </summary>
    Private Sub LstControls_DragEnter(sender As Object, e As DragEventArgs) Handles LstControls.DragEnter

        Try
            e.Effect = DragDropEffects.Move
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' While dragging, the row under the pointer is selected, so the highlight follows the pointer
    ''' as a drop-target hint. The selection is made only for drags that carry text, such as those
    ''' started by MouseMove.
    ''' </summary>
    Private Sub LstControls_DragOver(sender As Object, e As DragEventArgs) Handles LstControls.DragOver

        Try
            If e.Data.GetDataPresent(DataFormats.Text) = True Then
                e.Effect = DragDropEffects.Move
                Dim FromIdx As Integer = e.Data.GetData(DataFormats.Text)
                Dim Idx As Integer = Me.LstControls.IndexFromPoint(Me.LstControls.PointToClient(New Point(e.X, e.Y)))
                If Idx <> System.Windows.Forms.ListBox.NoMatches Then
                    LstControls.SetSelected(Idx, True)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts a drag only while the left button is held and the pointer has moved at least one
    ''' pixel on either axis from where it was pressed. For example, a press at (10,20) followed by
    ''' a move to (10,21) gives dy = 1 and starts a drag.
    ''' </summary>
    Private Sub LstControls_MouseMove(sender As Object, e As MouseEventArgs) Handles LstControls.MouseMove

        If e.Button = MouseButtons.Left Then

            Dim dx As Integer = e.X - MouseDownPos.X
            Dim dy As Integer = e.Y - MouseDownPos.Y


            ' With a threshold of 1, almost any left-button movement starts a drag. A larger
            ' threshold would make plain clicks less likely to turn into drags.
            If (Math.Abs(dx) >= 1) OrElse (Math.Abs(dy) >= 1) Then

                ' The source row is read from MouseDownPos, not from the current pointer position,
                ' so a fast move still drags the row that was pressed.
                Dim Idx As Integer = Me.LstControls.IndexFromPoint(MouseDownPos)

                If Idx <> System.Windows.Forms.ListBox.NoMatches Then
                    ' The index is sent as text because DragOver and DragDrop accept only Text
                    ' data. DoDragDrop blocks until the drop or the cancel, so DragDrop has
                    ' already run when it returns.
                    Me.LstControls.DoDragDrop(Idx.ToString(), DragDropEffects.Move)

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Records the press point in list coordinates. MouseMove depends on this running first, since
    ''' it reads both the offset and the source row from the stored point.
    ''' </summary>
    Private Sub LstControls_MouseDown(sender As Object, e As MouseEventArgs) Handles LstControls.MouseDown
        MouseDownPos = e.Location
    End Sub

    ''' <summary>
    ''' Stores the finished-report date format, then rebuilds and rechecks the finished-report
    ''' preview. A DBNull value leaves the format, the preview and the hidden warning as they are.
    ''' </summary>
    Private Sub TxtFinishedReportDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFinishedReportDateFormat.EditValueChanged
        LblInvalidCharsFinishedReport.Visible = False
        If Not IsDBNull(TxtFinishedReportDateFormat.EditValue) Then
            ASJob.FinishedReport.DateFormat = TxtFinishedReportDateFormat.EditValue
            LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)
            Try
                System.IO.Path.GetFullPath(LblFinishedReportFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsFinishedReport.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the finished-report folder and revalidates the preview, which is built from every
    ''' finished-report setting.
    ''' </summary>
    Private Sub TxtFinishedReportExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFinishedReportExportLocation.EditValueChanged
        LblInvalidCharsFinishedReport.Visible = False
        If Not IsDBNull(TxtFinishedReportExportLocation.EditValue) Then
            ASJob.FinishedReport.ExportLocation = TxtFinishedReportExportLocation.EditValue
            LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)
            Try
                System.IO.Path.GetFullPath(LblFinishedReportFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsFinishedReport.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same as the other finished-report handlers, but it updates the file name; all three share
    ''' one preview and one warning label.
    ''' </summary>
    Private Sub TxtFinishedReportFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFinishedReportFileName.EditValueChanged
        LblInvalidCharsFinishedReport.Visible = False
        If Not IsDBNull(TxtFinishedReportFileName.EditValue) Then
            ASJob.FinishedReport.FileName = TxtFinishedReportFileName.EditValue
            LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)
            Try
                System.IO.Path.GetFullPath(LblFinishedReportFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsFinishedReport.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the pivot date format and refreshes the pivot preview. An exception from GetFullPath
    ''' shows the pivot warning.
    ''' </summary>
    Private Sub TxtPivotDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtPivotDateFormat.EditValueChanged
        LblInvalidCharsPivot.Visible = False
        If Not IsDBNull(TxtPivotDateFormat.EditValue) Then
            ASJob.Pivot.DateFormat = TxtPivotDateFormat.EditValue
            LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
            Try
                System.IO.Path.GetFullPath(LblPivotFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsPivot.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the pivot folder; the preview and the check use the pivot section's file name and
    ''' date settings as they are stored at this moment.
    ''' </summary>
    Private Sub TxtPivotExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtPivotExportLocation.EditValueChanged
        LblInvalidCharsPivot.Visible = False
        If Not IsDBNull(TxtPivotExportLocation.EditValue) Then
            ASJob.Pivot.ExportLocation = TxtPivotExportLocation.EditValue
            LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
            Try
                System.IO.Path.GetFullPath(LblPivotFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsPivot.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the pivot file name and rechecks the combined pivot path.
    ''' </summary>
    Private Sub TxtPivotFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtPivotFileName.EditValueChanged
        LblInvalidCharsPivot.Visible = False
        If Not IsDBNull(TxtPivotFileName.EditValue) Then
            ASJob.Pivot.FileName = TxtPivotFileName.EditValue
            LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
            Try
                System.IO.Path.GetFullPath(LblPivotFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsPivot.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the summary date format, then rebuilds and checks the summary preview in the same way
    ''' as the other sections.
    ''' </summary>
    Private Sub TxtSummaryDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtSummaryDateFormat.EditValueChanged
        LblInvalidCharsSummary.Visible = False
        If Not IsDBNull(TxtSummaryDateFormat.EditValue) Then
            ASJob.Summary.DateFormat = TxtSummaryDateFormat.EditValue
            LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
            Try
                System.IO.Path.GetFullPath(LblSummaryFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsSummary.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the summary folder and rechecks the summary preview.
    ''' </summary>
    Private Sub TxtSummaryExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtSummaryExportLocation.EditValueChanged
        LblInvalidCharsSummary.Visible = False
        If Not IsDBNull(TxtSummaryExportLocation.EditValue) Then
            ASJob.Summary.ExportLocation = TxtSummaryExportLocation.EditValue
            LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
            Try
                System.IO.Path.GetFullPath(LblSummaryFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsSummary.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the summary file name; the summary warning shows only while the latest preview fails
    ''' the path check.
    ''' </summary>
    Private Sub TxtSummaryFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtSummaryFileName.EditValueChanged
        LblInvalidCharsSummary.Visible = False
        If Not IsDBNull(TxtSummaryFileName.EditValue) Then
            ASJob.Summary.FileName = TxtSummaryFileName.EditValue
            LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
            Try
                System.IO.Path.GetFullPath(LblSummaryFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsSummary.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Marks the command editor as the target of the token buttons. The target changes only on a
    ''' mouse press, so moving focus with the keyboard keeps the earlier target.
    ''' </summary>
    Private Sub TxtCommandText_MouseDown(sender As Object, e As MouseEventArgs) Handles TxtCommandText.MouseDown
        SelectedTXTEdit = TxtCommandText
    End Sub

    ''' <summary>
    ''' Marks the PowerShell editor as the target of the token buttons.
    ''' </summary>
    Private Sub TxtPowerShellText_MouseDown(sender As Object, e As MouseEventArgs) Handles TxtPowerShellText.MouseDown
        SelectedTXTEdit = TxtPowerShellText
    End Sub

    ''' <summary>
    ''' Inserts the token at the caret of the last-clicked editor. If no editor has been clicked
    ''' yet, SelectedTXTEdit is Nothing, the exception is caught, and nothing changes.
    ''' </summary>
    Private Sub BtnDetailsCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsCSVFileName.ItemClick
        Try
            ' Insert adds text and replaces none, so any selected text stays after the token. For
            ' example, with "run.bat" and SelectionStart 4, the result is
            ' "run.Details.CSV.FileNamebat".
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.CSV.FileName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the CSV path token at the caret of the last-clicked editor.
    ''' </summary>
    Private Sub BtnDetailsCSVFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsCSVFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.CSV.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the CSV full-name token at the caret of the target editor.
    ''' </summary>
    Private Sub BtnDetailsCSVFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsCSVFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.CSV.FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the DOCX file-name token; like the other token buttons, it replaces the editor's
    ''' whole Text with the new string.
    ''' </summary>
    Private Sub BtnDetailsDOCXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsDOCXFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.DOCX.FileName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the DOCX path token at the caret of the last-clicked editor.
    ''' </summary>
    Private Sub BtnDetailsDOCXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsDOCXFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.DOCX.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the DOCX full-name token at the caret of the target editor.
    ''' </summary>
    Private Sub BtnDetailsDOCXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsDOCXFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.DOCX.FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the HTML file-name token at the caret of the target editor.
    ''' </summary>
    Private Sub BtnDetailsHTMLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsHTMLFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.HTML.FileName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the HTML path token at the caret of the target editor.
    ''' </summary>
    Private Sub BtnDetailsHTMLFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsHTMLFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.HTML.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the HTML full-name token at the caret of the target editor.
    ''' </summary>
    Private Sub BtnDetailsHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsHTMLFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.HTML.FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the Image file-name token at the caret of the target editor.
    ''' </summary>
    Private Sub BtnDetailsImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsImageFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.Image.FileName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the Image path token at the caret of the target editor.
    ''' </summary>
    Private Sub BtnDetailsImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsImageFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.Image.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the Image full-name token at the caret of the target editor.
    ''' </summary>
    Private Sub BtnDetailsImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsImageFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.Image.FullName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the MHT file-name token at the caret of the target editor.
    ''' </summary>
    Private Sub BtnDetailsMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsMHTFileName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.MHT.FileName")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the MHT path token at the caret of the target editor.
    ''' </summary>
    Private Sub BtnDetailsMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsMHTFilePath.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.MHT.FilePath")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the MHT full-name token. As with every token button, a failure such as a missing
    ''' target is caught, and the text stays unchanged.
    ''' </summary>
    Private Sub BtnDetailsMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsMHTFullName.ItemClick
        Try
            SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "Details.MHT.FullName")
        Catch ex As Exception

        End Try
    End Sub

End Class
