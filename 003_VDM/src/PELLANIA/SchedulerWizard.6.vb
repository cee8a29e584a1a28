' Lets the wizard's six export sections (Details, CombinedExport, Summary, Pivot, Chart and
' FinishedReport) pick a folder and a date format and write them into the matching parts of ASJob,
' and lets the user reorder LstControls by drag and drop. Browse and format buttons write the
' picked value both to ASJob and to a text box. For Details, Combined and Chart, a changed text
' box value raises an EditValueChanged handler that writes ASJob again and rebuilds the preview
' label with ASJob.CreateFileName. For Details and Chart, that handler also shows an
' invalid-characters label when Path.GetFullPath rejects the preview. Option Compare Text makes
' the string comparisons here case-insensitive.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraEditors
Imports DevExpress.XtraReports.Design

Namespace PELLANIA
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' The empty-string check on SelectedPath, not the DialogResult, decides whether anything is
    ''' applied. Setting TxtDetailsExportLocation.EditValue to a different value raises
    ''' TxtDetailsExportLocation_EditValueChanged, which stores the path again and refreshes the
    ''' Details preview and its validity label.
    ''' </summary>
    Private Sub BtnDetailExportLocation_Click(sender As Object, e As EventArgs) Handles BtnDetailExportLocation.Click

        ' Cleared first so that a cancelled dialog leaves SelectedPath empty and the If below
        ' skips. Otherwise a folder picked by an earlier browse button would be applied to this
        ' section.
        Me.FBDExportLocation.SelectedPath = ""
        Dim f As DialogResult = FBDExportLocation.ShowDialog
        If FBDExportLocation.SelectedPath <> "" Then
            Dim ExportLocation = FBDExportLocation.SelectedPath.ToString
            ASJob.Details.ExportLocation = ExportLocation
            TxtDetailsExportLocation.EditValue = ExportLocation
        End If

    End Sub

    ''' <summary>
    ''' Same pattern for the combined export. The text box change then refreshes
    ''' LblCombinedFilePreview, which gets no path validity check.
    ''' </summary>
    Private Sub BtnCombinedExportLocation_Click(sender As Object, e As EventArgs) Handles BtnCombinedExportLocation.Click

        Me.FBDExportLocation.SelectedPath = ""
        Dim f As DialogResult = FBDExportLocation.ShowDialog
        If FBDExportLocation.SelectedPath <> "" Then
            Dim ExportLocation = FBDExportLocation.SelectedPath.ToString
            ASJob.CombinedExport.ExportLocation = ExportLocation
            TxtCombinedExportLocation.EditValue = ExportLocation
        End If

    End Sub

    ''' <summary>
    ''' Same pattern for the summary export. The text box is filled from SelectedPath directly,
    ''' which is the same string already stored in ASJob.Summary.ExportLocation.
    ''' </summary>
    Private Sub BtnSummaryExportLocation_Click(sender As Object, e As EventArgs) Handles BtnSummaryExportLocation.Click

        Me.FBDExportLocation.SelectedPath = ""
        Dim f As DialogResult = FBDExportLocation.ShowDialog
        If FBDExportLocation.SelectedPath <> "" Then
            Dim ExportLocation = FBDExportLocation.SelectedPath.ToString
            ASJob.Summary.ExportLocation = ExportLocation
            Me.TxtSummaryExportLocation.EditValue = Me.FBDExportLocation.SelectedPath
        End If

    End Sub

    ''' <summary>
    ''' Same pattern for the pivot export, storing the folder in ASJob.Pivot.ExportLocation and
    ''' TxtPivotExportLocation.
    ''' </summary>
    Private Sub BtnPivotExportLocation_Click(sender As Object, e As EventArgs) Handles BtnPivotExportLocation.Click

        Me.FBDExportLocation.SelectedPath = ""
        Dim f As DialogResult = FBDExportLocation.ShowDialog
        If FBDExportLocation.SelectedPath <> "" Then
            Dim ExportLocation = FBDExportLocation.SelectedPath.ToString
            ASJob.Pivot.ExportLocation = ExportLocation
            Me.TxtPivotExportLocation.EditValue = Me.FBDExportLocation.SelectedPath
        End If

    End Sub

    ''' <summary>
    ''' Same pattern for the chart export. A changed TxtChartExportLocation value raises
    ''' TxtChartExportLocation_EditValueChanged, which rebuilds and checks the chart preview.
    ''' </summary>
    Private Sub BtnChartExportLocation_Click(sender As Object, e As EventArgs) Handles BtnChartExportLocation.Click

        Me.FBDExportLocation.SelectedPath = ""
        Dim f As DialogResult = FBDExportLocation.ShowDialog
        If FBDExportLocation.SelectedPath <> "" Then
            Dim ExportLocation = FBDExportLocation.SelectedPath.ToString
            ASJob.Chart.ExportLocation = ExportLocation
            Me.TxtChartExportLocation.EditValue = Me.FBDExportLocation.SelectedPath
        End If

    End Sub

    ''' <summary>
    ''' Same pattern for the finished report, storing the folder in
    ''' ASJob.FinishedReport.ExportLocation and TxtFinishedReportExportLocation.
    ''' </summary>
    Private Sub BtnFRExportLocation_Click(sender As Object, e As EventArgs) Handles BtnFRExportLocation.Click

        Me.FBDExportLocation.SelectedPath = ""
        Dim f As DialogResult = FBDExportLocation.ShowDialog
        If FBDExportLocation.SelectedPath <> "" Then
            Dim ExportLocation = FBDExportLocation.SelectedPath.ToString
            ASJob.FinishedReport.ExportLocation = ExportLocation
            Me.TxtFinishedReportExportLocation.EditValue = Me.FBDExportLocation.SelectedPath
        End If

    End Sub

    ''' <summary>
    ''' Opens the report format-string editor with an empty starting format, so the current value is
    ''' not preloaded. Using disposes the dialog whether or not it was confirmed.
    ''' </summary>
    Private Sub BtnDetailsDateFormat_Click(sender As Object, e As EventArgs) Handles BtnDetailsDateFormat.Click

        Using f As New XRFormatStringEditorForm("", Nothing, Nothing)
            Dim r As DialogResult = f.ShowDialog()
            ' Only the literal pieces "Format(", "{0" and "}" are removed, so "{0:yyyyMMdd}" becomes
            ' ":yyyyMMdd". Only when the dialog is confirmed is its EditValue written to both the
            ' job and the text box.
            If r = DialogResult.OK Then
                ASJob.Details.DateFormat = f.EditValue.Replace("Format(", "").Replace("{0", "").Replace("}", "")
                ' A changed text box value raises TxtDetailsDateFormat_EditValueChanged, which
                ' assigns the same stripped string to ASJob.Details.DateFormat again and rebuilds
                ' the Details preview. The two writes therefore agree.
                Me.TxtDetailsDateFormat.EditValue = f.EditValue.Replace("Format(", "").Replace("{0", "").Replace("}", "")
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Same editor flow for the combined export. Its text box handler refreshes
    ''' LblCombinedFilePreview.
    ''' </summary>
    Private Sub BtnCombinedDateFormat_Click(sender As Object, e As EventArgs) Handles BtnCombinedDateFormat.Click

        Using f As New XRFormatStringEditorForm("", Nothing, Nothing)
            Dim r As DialogResult = f.ShowDialog()
            If r = DialogResult.OK Then
                ASJob.CombinedExport.DateFormat = f.EditValue.Replace("Format(", "").Replace("{0", "").Replace("}", "")
                Me.TxtCombinedDateFormat.EditValue = f.EditValue.Replace("Format(", "").Replace("{0", "").Replace("}", "")
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Same editor flow for the summary export, writing ASJob.Summary.DateFormat and
    ''' TxtSummaryDateFormat.
    ''' </summary>
    Private Sub BtnSummaryDateFormat_Click(sender As Object, e As EventArgs) Handles BtnSummaryDateFormat.Click

        Using f As New XRFormatStringEditorForm("", Nothing, Nothing)
            Dim r As DialogResult = f.ShowDialog()
            If r = DialogResult.OK Then
                ASJob.Summary.DateFormat = f.EditValue.Replace("Format(", "").Replace("{0", "").Replace("}", "")
                Me.TxtSummaryDateFormat.EditValue = f.EditValue.Replace("Format(", "").Replace("{0", "").Replace("}", "")
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Same editor flow with ShowDialog compared inline. Traced example: "Format({0:dd-MM-yyyy})"
    ''' loses "Format(" to give "{0:dd-MM-yyyy})", then "{0" to give ":dd-MM-yyyy})", then "}" to
    ''' give ":dd-MM-yyyy)". Only the three listed pieces are ever removed.
    ''' </summary>
    Private Sub BtnPivotDateFormat_Click(sender As Object, e As EventArgs) Handles BtnPivotDateFormat.Click

        Using f As New XRFormatStringEditorForm("", Nothing, Nothing)
            If f.ShowDialog() = DialogResult.OK Then
                ASJob.Pivot.DateFormat = f.EditValue.Replace("Format(", "").Replace("{0", "").Replace("}", "")
                Me.TxtPivotDateFormat.EditValue = f.EditValue.Replace("Format(", "").Replace("{0", "").Replace("}", "")
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Same editor flow for the chart. A changed TxtChartDateFormat value triggers the chart
    ''' preview rebuild and validity check below.
    ''' </summary>
    Private Sub BtnChartDateFormat_Click(sender As Object, e As EventArgs) Handles BtnChartDateFormat.Click

        Using f As New XRFormatStringEditorForm("", Nothing, Nothing)
            If f.ShowDialog() = DialogResult.OK Then
                ASJob.Chart.DateFormat = f.EditValue.Replace("Format(", "").Replace("{0", "").Replace("}", "")
                Me.TxtChartDateFormat.EditValue = f.EditValue.Replace("Format(", "").Replace("{0", "").Replace("}", "")
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Same editor flow for the finished report, writing ASJob.FinishedReport.DateFormat and
    ''' TxtFinishedReportDateFormat.
    ''' </summary>
    Private Sub BtnFRDateFormat_Click(sender As Object, e As EventArgs) Handles BtnFRDateFormat.Click

        Using f As New XRFormatStringEditorForm("", Nothing, Nothing)
            Dim r As DialogResult = f.ShowDialog()
            If r = DialogResult.OK Then
                ASJob.FinishedReport.DateFormat = f.EditValue.Replace("Format(", "").Replace("{0", "").Replace("}", "")
                Me.TxtFinishedReportDateFormat.EditValue = f.EditValue.Replace("Format(", "").Replace("{0", "").Replace("}", "")
            End If
        End Using

    End Sub

    ''' <summary>
    ''' The label is hidden before the check, so an edit that makes the preview valid again clears
    ''' an earlier warning. The DBNull guard skips cleared editors and leaves ASJob and the preview
    ''' unchanged.
    ''' </summary>
    Private Sub TxtChartDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtChartDateFormat.EditValueChanged

        Me.LblInvalidCharsChart.Visible = False
        If Not IsDBNull(TxtChartDateFormat.EditValue) Then
            ' Must be stored before CreateFileName runs, because that call reads every argument
            ' back from ASJob.Chart rather than from the text boxes.
            ASJob.Chart.DateFormat = TxtChartDateFormat.EditValue
            Me.LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", Me.ASJob.Chart.DateValue)
            Try
                ' GetFullPath is used only as a probe and its result is discarded. Any exception
                ' it throws, for input it rejects as a path, is caught and only makes
                ' LblInvalidCharsChart visible.
                Dim path1 As String = System.IO.Path.GetFullPath(Me.LblChartFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsChart.Visible = True
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Same rebuild-and-check flow as the chart date format, driven by a change to the export
    ''' folder.
    ''' </summary>
    Private Sub TxtChartExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtChartExportLocation.EditValueChanged

        Me.LblInvalidCharsChart.Visible = False
        If Not IsDBNull(TxtChartExportLocation.EditValue) Then
            ASJob.Chart.ExportLocation = TxtChartExportLocation.EditValue
            Me.LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", Me.ASJob.Chart.DateValue)
            Try
                Dim path1 As String = System.IO.Path.GetFullPath(Me.LblChartFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsChart.Visible = True
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Same rebuild-and-check flow, driven by the chart file name. A new name that holds a
    ''' character GetFullPath rejects shows the warning label.
    ''' </summary>
    Private Sub TxtChartFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtChartFileName.EditValueChanged

        Me.LblInvalidCharsChart.Visible = False
        If Not IsDBNull(TxtChartFileName.EditValue) Then
            ASJob.Chart.FileName = TxtChartFileName.EditValue
            Me.LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", Me.ASJob.Chart.DateValue)
            Try
                Dim path1 As String = System.IO.Path.GetFullPath(Me.LblChartFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsChart.Visible = True
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Details counterpart of the chart handler. It stores the format in ASJob.Details, rebuilds
    ''' LblDetailsFilePreview and toggles LblInvalidCharsDetails.
    ''' </summary>
    Private Sub TxtDetailsDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtDetailsDateFormat.EditValueChanged

        Me.LblInvalidCharsDetails.Visible = False
        If Not IsDBNull(TxtDetailsDateFormat.EditValue) Then
            ASJob.Details.DateFormat = TxtDetailsDateFormat.EditValue
            Me.LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", Me.ASJob.Details.DateValue)
            Try
                Dim path1 As String = System.IO.Path.GetFullPath(Me.LblDetailsFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsDetails.Visible = True
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Same Details flow, driven by the export folder text box, which the Details browse button
    ''' also sets.
    ''' </summary>
    Private Sub TxtDetailsExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtDetailsExportLocation.EditValueChanged

        Me.LblInvalidCharsDetails.Visible = False
        If Not IsDBNull(TxtDetailsExportLocation.EditValue) Then
            ASJob.Details.ExportLocation = TxtDetailsExportLocation.EditValue
            Me.LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", Me.ASJob.Details.DateValue)
            Try
                Dim path1 As String = System.IO.Path.GetFullPath(Me.LblDetailsFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsDetails.Visible = True
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Same Details flow, driven by the file name.
    ''' </summary>
    Private Sub TxtDetailsFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtDetailsFileName.EditValueChanged

        Me.LblInvalidCharsDetails.Visible = False
        If Not IsDBNull(TxtDetailsFileName.EditValue) Then
            ASJob.Details.FileName = TxtDetailsFileName.EditValue
            Me.LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", Me.ASJob.Details.DateValue)
            Try
                Dim path1 As String = System.IO.Path.GetFullPath(Me.LblDetailsFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsDetails.Visible = True
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Combined export preview: unlike Details and Chart, it passes "" as the last CreateFileName
    ''' argument instead of a DateValue. It also runs no GetFullPath check, so no warning label is
    ''' shown.
    ''' </summary>
    Private Sub TxtCombinedDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtCombinedDateFormat.EditValueChanged

        If Not IsDBNull(TxtCombinedDateFormat.EditValue) Then
            ASJob.CombinedExport.DateFormat = TxtCombinedDateFormat.EditValue
            Me.LblCombinedFilePreview.Text = ASJob.CreateFileName(ASJob.CombinedExport.FileName, ASJob.CombinedExport.ExportLocation, ASJob.CombinedExport.AddDateBefore, ASJob.CombinedExport.AddDateAfter, ASJob.CombinedExport.DateFormat, "", "")
        End If

    End Sub

    ''' <summary>
    ''' Same combined flow, driven by the export folder text box.
    ''' </summary>
    Private Sub TxtCombinedExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtCombinedExportLocation.EditValueChanged

        If Not IsDBNull(TxtCombinedExportLocation.EditValue) Then
            ASJob.CombinedExport.ExportLocation = TxtCombinedExportLocation.EditValue
            Me.LblCombinedFilePreview.Text = ASJob.CreateFileName(ASJob.CombinedExport.FileName, ASJob.CombinedExport.ExportLocation, ASJob.CombinedExport.AddDateBefore, ASJob.CombinedExport.AddDateAfter, ASJob.CombinedExport.DateFormat, "", "")
        End If

    End Sub

    ''' <summary>
    ''' Same combined flow, driven by the file name.
    ''' </summary>
    Private Sub TxtCombinedFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtCombinedFileName.EditValueChanged

        If Not IsDBNull(TxtCombinedFileName.EditValue) Then
            ASJob.CombinedExport.FileName = TxtCombinedFileName.EditValue
            Me.LblCombinedFilePreview.Text = ASJob.CreateFileName(ASJob.CombinedExport.FileName, ASJob.CombinedExport.ExportLocation, ASJob.CombinedExport.AddDateBefore, ASJob.CombinedExport.AddDateAfter, ASJob.CombinedExport.DateFormat, "", "")
        End If

    End Sub

    ''' <summary>
    ''' The drag data must be text that converts to the source item's index. Example: with items A,
    ''' B, C, D, dropping index 0 onto C (index 2) removes A, giving B, C, D, then inserts at 2,
    ''' giving B, C, A, D. A dropped item therefore lands after the target when moved downward.
    ''' </summary>
    Private Sub Lst_DragDrop(sender As Object, e As DragEventArgs) Handles LstControls.DragDrop

        Try
            Dim oView As ViewInfo = Globals.CurrentUser.ReturnView()
            If (e.Data.GetDataPresent(DataFormats.Text)) Then
                Dim FromIndex As Integer = e.Data.GetData(DataFormats.Text)
                Dim ToIndex As Integer = LstControls.IndexFromPoint(LstControls.PointToClient(New Point(e.X, e.Y)))
                ' IndexFromPoint returns -1 when the drop point is not over an item, such as the
                ' empty area below the last row. In that case the list is left as it was.
                If (ToIndex = -1) Then Exit Sub
                Dim Item As Object = LstControls.Items(FromIndex)
                LstControls.Items.Remove(Item)
                LstControls.Items.Insert(ToIndex, Item)
                LstControls.SetSelected(ToIndex, True)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Every drag entering the list is offered a Move effect regardless of its data format.
    ''' DragOver and DragDrop then check for text data.
    ''' </summary>
    Private Sub Lst_DragEnter(sender As Object, e As DragEventArgs) Handles LstControls.DragEnter

        Try
            e.Effect = DragDropEffects.Move
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Selects the item under the cursor while dragging as visual feedback for the drop target. A
    ''' non-numeric text payload fails its Integer conversion and is swallowed by the Catch.
    ''' </summary>
    Private Sub Lst_DragOver(sender As Object, e As DragEventArgs) Handles LstControls.DragOver

        Try
            If (e.Data.GetDataPresent(DataFormats.Text)) Then
                e.Effect = DragDropEffects.Move
                Dim FromIndex As Integer = e.Data.GetData(DataFormats.Text)
                Dim ToIndex As Integer = LstControls.IndexFromPoint(LstControls.PointToClient(New Point(e.X, e.Y)))
                If (ToIndex = -1) Then Exit Sub
                LstControls.SetSelected(ToIndex, True)
            End If
        Catch ex As Exception

        End Try

    End Sub

End Class
End Namespace
