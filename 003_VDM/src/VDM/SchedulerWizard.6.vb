' Backs three kinds of interaction on a DevExpress form: dragging items out of LstControls, live
' file-name previews for the finished report, pivot and summary outputs, and inserting placeholder
' tokens into a memo editor. Each file-name handler writes the one value that was edited into its
' section of ASJob, then rebuilds that section's preview through ASJob.CreateFileName using all of
' the section's settings. Path.GetFullPath is then called only as a check, and an exception from
' it shows that section's invalid-characters label. The token buttons depend on ActiveMemo, which
' is set only by a MouseDown on one of the two memos; before that, every insert fails quietly.
Imports System.Net.Http
Imports DevExpress.XtraPivotGrid.Designer
Imports Newtonsoft.Json
Imports System.Drawing.Printing
Imports NAudio.Wave
Imports DevExpress.XtraCharts
Imports CrystalDecisions.CrystalReports.Engine

Namespace VDM
Partial Public Class SchedulerWizard
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    Inherits DevExpress.XtraEditors.XtraForm
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' WithEvents is what allows the Handles clauses below to attach EditValueChanged handlers to
    ''' these four editors.
    ''' </summary>
    Friend WithEvents TxtPivotDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TxtPivotExportLocation As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TxtPivotFileName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TxtFinishedReportDateFormat As DevExpress.XtraEditors.TextEdit

    ''' <summary>
    ''' Starts a drag only while the left button is held, measured against the point saved in
    ''' MouseDown. The threshold is one pixel, so any movement on either axis starts it.
    ''' </summary>
    Private Sub LstControls_MouseMove(sender As Object, e As MouseEventArgs) Handles LstControls.MouseMove
        If (e.Button <> MouseButtons.Left) Then Return
        ' Worked example: pressed at (10,10) and now at (10,11) gives a delta of (0,1), and Abs(1)
        ' >= 1 starts the drag.
        Dim _point = New Point(e.X - lastPoint.X, e.Y - lastPoint.Y)
        If (Math.Abs(_point.X) >= 1) OrElse (Math.Abs(_point.Y) >= 1) Then
            Dim source As DragDropEffects
            ' IndexFromPoint returns -1 when the pointer is not over an item, so a drag from empty
            ' list space is ignored.
            Dim index = LstControls.IndexFromPoint(e.Location)
            ' The dragged data is the item's index as text, not the item itself, so a drop target
            ' has to parse it back and look up the entry in LstControls.
            If index <> -1 Then source = LstControls.DoDragDrop(index.ToString, DragDropEffects.Move)
        End If
    End Sub

    ''' <summary>
    ''' Drag origin for LstControls_MouseMove. It stays at (0,0) until the first MouseDown on the
    ''' list.
    ''' </summary>
    Private lastPoint As Point
    Private Sub LstControls_MouseDown(sender As Object, e As MouseEventArgs) Handles LstControls.MouseDown
        lastPoint = e.Location
    End Sub

    ''' <summary>
    ''' Each preview handler first hides the label, so an error flagged by an earlier edit clears.
    ''' If the new EditValue is DBNull, nothing is stored and the preview keeps its previous text,
    ''' with the label left hidden.
    ''' </summary>
    Private Sub TxtFinishedReportDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFinishedReportDateFormat.EditValueChanged
        LblInvalidCharsFinishedReport.Visible = False
        Dim dateFormat As Object = TxtFinishedReportDateFormat.EditValue
        If Not IsDBNull(dateFormat) Then
            ASJob.FinishedReport.DateFormat = dateFormat
            ' The preview is rebuilt from every FinishedReport setting, not just the edited one.
            ' So changing any single field yields the full resulting name, with an empty string
            ' passed as the sixth argument.
            LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)
            Try
                ' The resolved path is discarded. The call only tests whether the framework
                ' accepts the preview as a path, and any exception here means the name cannot be
                ' used as written.
                Dim FullPath = System.IO.Path.GetFullPath(LblFinishedReportFilePreview.Text)
            Catch ex As Exception
                ' The label is the only feedback. The invalid value has already been stored in
                ' ASJob.FinishedReport above, so it is kept even when flagged.
                LblInvalidCharsFinishedReport.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the date-format handler, but stores the export location. A folder change alone
    ''' can make the combined preview invalid.
    ''' </summary>
    Private Sub TxtFinishedReportExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFinishedReportExportLocation.EditValueChanged
        LblInvalidCharsFinishedReport.Visible = False
        Dim exportLocation As Object = TxtFinishedReportExportLocation.EditValue
        If Not IsDBNull(exportLocation) Then
            ASJob.FinishedReport.ExportLocation = exportLocation
            LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)
            Try
                Dim FullPath = System.IO.Path.GetFullPath(LblFinishedReportFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsFinishedReport.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same flow for the file name. Characters typed here go straight into the preview that
    ''' GetFullPath checks.
    ''' </summary>
    Private Sub TxtFinishedReportFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFinishedReportFileName.EditValueChanged
        LblInvalidCharsFinishedReport.Visible = False
        Dim fileName As Object = TxtFinishedReportFileName.EditValue
        If Not IsDBNull(fileName) Then
            ASJob.FinishedReport.FileName = fileName
            LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)
            Try
                Dim FullPath = System.IO.Path.GetFullPath(LblFinishedReportFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsFinishedReport.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Pivot counterpart of the finished-report handlers. It reads and writes only ASJob.Pivot and
    ''' toggles only LblInvalidCharsPivot, so the sections never affect each other's previews.
    ''' </summary>
    Private Sub TxtPivotDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtPivotDateFormat.EditValueChanged
        LblInvalidCharsPivot.Visible = False
        Dim dateFormat As Object = TxtPivotDateFormat.EditValue
        If Not IsDBNull(dateFormat) Then
            ASJob.Pivot.DateFormat = dateFormat
            ' Built from all Pivot settings, so AddDateBefore, AddDateAfter and DateValue shape
            ' the preview even though only the format changed.
            LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
            Try
                Dim FullPath = System.IO.Path.GetFullPath(LblPivotFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsPivot.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the pivot export location and re-validates the combined pivot path.
    ''' </summary>
    Private Sub TxtPivotExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtPivotExportLocation.EditValueChanged
        LblInvalidCharsPivot.Visible = False
        Dim exportLocation As Object = TxtPivotExportLocation.EditValue
        If Not IsDBNull(exportLocation) Then
            ' The location is stored before validation, so an invalid folder persists in
            ' ASJob.Pivot while the label is shown.
            ASJob.Pivot.ExportLocation = exportLocation
            LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
            Try
                Dim FullPath = System.IO.Path.GetFullPath(LblPivotFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsPivot.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the pivot file name and refreshes the pivot preview.
    ''' </summary>
    Private Sub TxtPivotFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtPivotFileName.EditValueChanged
        LblInvalidCharsPivot.Visible = False
        Dim fileName As Object = TxtPivotFileName.EditValue
        If Not IsDBNull(fileName) Then
            ASJob.Pivot.FileName = fileName
            LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
            Try
                Dim FullPath = System.IO.Path.GetFullPath(LblPivotFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsPivot.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Summary counterpart. It reads and writes only ASJob.Summary and toggles only
    ''' LblInvalidCharsSummary.
    ''' </summary>
    Private Sub TxtSummaryDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtSummaryDateFormat.EditValueChanged
        LblInvalidCharsSummary.Visible = False
        Dim dateFormat As Object = TxtSummaryDateFormat.EditValue
        If Not IsDBNull(dateFormat) Then
            ASJob.Summary.DateFormat = dateFormat
            ' All Summary settings feed the preview, with the same empty sixth argument as the
            ' other sections.
            LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
            Try
                Dim FullPath = System.IO.Path.GetFullPath(LblSummaryFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsSummary.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the summary export location and re-validates the summary path.
    ''' </summary>
    Private Sub TxtSummaryExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtSummaryExportLocation.EditValueChanged
        LblInvalidCharsSummary.Visible = False
        Dim exportLocation As Object = TxtSummaryExportLocation.EditValue
        If Not IsDBNull(exportLocation) Then
            ASJob.Summary.ExportLocation = exportLocation
            LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
            Try
                Dim FullPath = System.IO.Path.GetFullPath(LblSummaryFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsSummary.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the summary file name and refreshes the summary preview.
    ''' </summary>
    Private Sub TxtSummaryFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtSummaryFileName.EditValueChanged
        LblInvalidCharsSummary.Visible = False
        Dim fileName As Object = TxtSummaryFileName.EditValue
        If Not IsDBNull(fileName) Then
            ASJob.Summary.FileName = fileName
            LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
            Try
                Dim FullPath = System.IO.Path.GetFullPath(LblSummaryFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsSummary.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Target of the token buttons below. It is Nothing until one of the two memos is clicked, and
    ''' only MouseDown changes it, so moving focus with the keyboard leaves it pointing at the last
    ''' memo clicked.
    ''' </summary>
    Private ActiveMemo As DevExpress.XtraEditors.MemoEdit
    ''' <summary>
    ''' Clicking the command memo makes it the destination for later token inserts.
    ''' </summary>
    Private Sub TxtCommandText_MouseDown(sender As Object, e As MouseEventArgs) Handles TxtCommandText.MouseDown
        ActiveMemo = TxtCommandText
    End Sub

    ''' <summary>
    ''' Clicking the PowerShell memo makes it the destination instead.
    ''' </summary>
    Private Sub TxtPowerShellText_MouseDown(sender As Object, e As MouseEventArgs) Handles TxtPowerShellText.MouseDown
        ActiveMemo = TxtPowerShellText
    End Sub

    ''' <summary>
    ''' Each token button inserts its placeholder at the caret of ActiveMemo. If text is selected,
    ''' the token goes in at the selection start and the selected text stays. Example: Text "copy
    ''' x" with the caret at 5 becomes "copy %JOBFILECSVNAME% x".
    ''' </summary>
    Private Sub BtnDetailsCSVFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsCSVFileName.ItemClick
        Try
            ' Any exception, such as ActiveMemo still being Nothing, is swallowed, so the click
            ' does nothing.
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILECSVNAME%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Tokens come in three forms per format: a NAME suffix, a PATH suffix, and a bare form named
    ''' for the full name. This one inserts the CSV path form.
    ''' </summary>
    Private Sub BtnDetailsCSVFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsCSVFilePath.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILECSVPATH%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The bare CSV token, inserted by the full-name button.
    ''' </summary>
    Private Sub BtnDetailsCSVFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsCSVFullName.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILECSV%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' DOCX tokens follow the same NAME, PATH and bare pattern as the CSV ones.
    ''' </summary>
    Private Sub BtnDetailsDOCXFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsDOCXFileName.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILEDOCXNAME%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the DOCX path token at the caret of the last clicked memo.
    ''' </summary>
    Private Sub BtnDetailsDOCXFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsDOCXFilePath.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILEDOCXPATH%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the bare DOCX token for the full name.
    ''' </summary>
    Private Sub BtnDetailsDOCXFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsDOCXFullName.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILEDOCX%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' HTML tokens follow the same three-form pattern.
    ''' </summary>
    Private Sub BtnDetailsHTMLFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsHTMLFileName.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILEHTMLNAME%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the HTML path token.
    ''' </summary>
    Private Sub BtnDetailsHTMLFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsHTMLFilePath.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILEHTMLPATH%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the bare HTML token for the full name.
    ''' </summary>
    Private Sub BtnDetailsHTMLFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsHTMLFullName.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILEHTML%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Image tokens follow the same three-form pattern.
    ''' </summary>
    Private Sub BtnDetailsImageFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsImageFileName.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILEIMAGENAME%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the image path token.
    ''' </summary>
    Private Sub BtnDetailsImageFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsImageFilePath.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILEIMAGEPATH%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the bare image token for the full name.
    ''' </summary>
    Private Sub BtnDetailsImageFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsImageFullName.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILEIMAGE%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The MHT buttons insert tokens spelled MHTML, so the button names and the inserted text do
    ''' not match.
    ''' </summary>
    Private Sub BtnDetailsMHTFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsMHTFileName.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILEMHTMLNAME%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the MHTML path token.
    ''' </summary>
    Private Sub BtnDetailsMHTFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsMHTFilePath.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILEMHTMLPATH%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the bare MHTML token for the full name.
    ''' </summary>
    Private Sub BtnDetailsMHTFullName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsMHTFullName.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILEMHTML%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' PDF tokens follow the same pattern; this button inserts the name form.
    ''' </summary>
    Private Sub BtnDetailsPDFFileName_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsPDFFileName.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILEPDFNAME%")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts the PDF path token at the caret, failing silently if no memo has been clicked yet.
    ''' </summary>
    Private Sub BtnDetailsPDFFilePath_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDetailsPDFFilePath.ItemClick
        Try
            ActiveMemo.Text = ActiveMemo.Text.Insert(ActiveMemo.SelectionStart, "%JOBFILEPDFPATH%")
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
