Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Container
Imports DevExpress.XtraScheduler
Imports System.IO

Namespace PELLANIA
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Pairs a wizard page with a count of the controls placed on it. The count starts at zero.
    ''' </summary>
    Public Class WizardPageInfo
        Public Property Page As DevExpress.XtraWizard.WizardPage
        Public Property ControlsAdded As Integer = 0
    End Class

    'Chart
    Private Sub ChkChartAddDateAfter_CheckedChanged(sender As Object, e As EventArgs) Handles ChkChartAddDateAfter.CheckedChanged
        ' Until ASJob is assigned, ticking the box changes only the control. The job is not
        ' updated and no preview is built.
        If Not ASJob Is Nothing Then
            ' The warning is hidden before the preview is rebuilt, so correcting the name clears
            ' an earlier warning. It shows again only if the new preview fails to parse.
            Me.LblInvalidCharsChart.Visible = False
            ' The job is updated before the preview is built because CreateFileName reads both
            ' date flags from the job, not from the check boxes.
            ASJob.Chart.AddDateAfter = ChkChartAddDateAfter.Checked
            ' If the edit value is DBNull, the flag is still saved, but the preview label keeps
            ' its previous text and the warning stays hidden.
            If Not IsDBNull(TxtChartDateValue.EditValue) Then
                LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", ASJob.Chart.DateValue)
                Try
                    ' The result is discarded. GetFullPath is called only because it throws on a
                    ' path it cannot parse, such as one with characters Windows forbids, a colon
                    ' outside the drive prefix, or a path that is too long. Any exception here
                    ' counts as an invalid path.
                    Dim FullFilePath As String = Path.GetFullPath(LblChartFilePreview.Text)
                Catch ex As Exception
                    Me.LblInvalidCharsChart.Visible = True
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same steps as the date-after handler, but this one stores the date-before flag. The preview
    ''' is rebuilt from both stored flags, so it reflects the current state of both boxes.
    ''' </summary>
    Private Sub ChkChartAddDateBefore_CheckedChanged(sender As Object, e As EventArgs) Handles ChkChartAddDateBefore.CheckedChanged
        If Not ASJob Is Nothing Then
            Me.LblInvalidCharsChart.Visible = False
            ASJob.Chart.AddDateBefore = ChkChartAddDateBefore.Checked
            If Not IsDBNull(TxtChartDateValue.EditValue) Then
                LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", ASJob.Chart.DateValue)
                Try
                    Dim FullFilePath As String = Path.GetFullPath(LblChartFilePreview.Text)
                Catch ex As Exception
                    Me.LblInvalidCharsChart.Visible = True
                End Try
            End If
        End If
    End Sub

    'Finished Report
    Private Sub ChkFinishedReportAddDateAfter_CheckedChanged(sender As Object, e As EventArgs) Handles ChkFinishedReportAddDateAfter.CheckedChanged
        If Not ASJob Is Nothing Then
            Me.LblInvalidCharsFinishedReport.Visible = False
            ASJob.FinishedReport.AddDateAfter = ChkFinishedReportAddDateAfter.Checked
            ' For the finished report, the preview is skipped only when the date format box holds
            ' DBNull. The date value itself comes from the job.
            If Not IsDBNull(TxtFinishedReportDateFormat.EditValue) Then
                LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)
                Try
                    Dim FullFilePath As String = Path.GetFullPath(LblFinishedReportFilePreview.Text)
                Catch ex As Exception
                    Me.LblInvalidCharsFinishedReport.Visible = True
                End Try
            End If
        End If
    End Sub

    Private Sub ChkFinishedReportAddDateBefore_CheckedChanged(sender As Object, e As EventArgs) Handles ChkFinishedReportAddDateBefore.CheckedChanged
        If Not ASJob Is Nothing Then
            Me.LblInvalidCharsFinishedReport.Visible = False
            ASJob.FinishedReport.AddDateBefore = ChkFinishedReportAddDateBefore.Checked
            If Not IsDBNull(TxtFinishedReportDateFormat.EditValue) Then
                LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)
                Try
                    Dim FullFilePath As String = Path.GetFullPath(LblFinishedReportFilePreview.Text)
                Catch ex As Exception
                    Me.LblInvalidCharsFinishedReport.Visible = True
                End Try
            End If
        End If
    End Sub

    'Pivot
    Private Sub ChkPivotAddDateAfter_CheckedChanged(sender As Object, e As EventArgs) Handles ChkPivotAddDateAfter.CheckedChanged
        If Not ASJob Is Nothing Then
            Me.LblInvalidCharsPivot.Visible = False
            ASJob.Pivot.AddDateAfter = ChkPivotAddDateAfter.Checked
            ' For the pivot, the preview is skipped only when the date format box holds DBNull.
            If Not IsDBNull(TxtPivotDateFormat.EditValue) Then
                LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
                Try
                    Dim FullFilePath As String = Path.GetFullPath(LblPivotFilePreview.Text)
                Catch ex As Exception
                    Me.LblInvalidCharsPivot.Visible = True
                End Try
            End If
        End If
    End Sub

    Private Sub ChkPivotAddDateBefore_CheckedChanged(sender As Object, e As EventArgs) Handles ChkPivotAddDateBefore.CheckedChanged
        If Not ASJob Is Nothing Then
            Me.LblInvalidCharsPivot.Visible = False
            ASJob.Pivot.AddDateBefore = ChkPivotAddDateBefore.Checked
            If Not IsDBNull(TxtPivotDateFormat.EditValue) Then
                LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
                Try
                    Dim FullFilePath As String = Path.GetFullPath(LblPivotFilePreview.Text)
                Catch ex As Exception
                    Me.LblInvalidCharsPivot.Visible = True
                End Try
            End If
        End If
    End Sub

    'Summary
    Private Sub ChkSummaryAddDateAfter_CheckedChanged(sender As Object, e As EventArgs) Handles ChkSummaryAddDateAfter.CheckedChanged
        If Not ASJob Is Nothing Then
            Me.LblInvalidCharsSummary.Visible = False
            ASJob.Summary.AddDateAfter = ChkSummaryAddDateAfter.Checked
            ' For the summary, the preview is skipped only when the date format box holds DBNull.
            If Not IsDBNull(TxtSummaryDateFormat.EditValue) Then
                LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
                Try
                    Dim FullFilePath As String = Path.GetFullPath(LblSummaryFilePreview.Text)
                Catch ex As Exception
                    Me.LblInvalidCharsSummary.Visible = True
                End Try
            End If
        End If
    End Sub

    Private Sub ChkSummaryAddDateBefore_CheckedChanged(sender As Object, e As EventArgs) Handles ChkSummaryAddDateBefore.CheckedChanged
        If Not ASJob Is Nothing Then
            Me.LblInvalidCharsSummary.Visible = False
            ASJob.Summary.AddDateBefore = ChkSummaryAddDateBefore.Checked
            If Not IsDBNull(TxtSummaryDateFormat.EditValue) Then
                LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
                Try
                    Dim FullFilePath As String = Path.GetFullPath(LblSummaryFilePreview.Text)
                Catch ex As Exception
                    Me.LblInvalidCharsSummary.Visible = True
                End Try
            End If
        End If
    End Sub

    'Details
    Private Sub ChkDetailsAddDateAfter_CheckedChanged(sender As Object, e As EventArgs) Handles ChkDetailsAddDateAfter.CheckedChanged
        If Not ASJob Is Nothing Then
            Me.LblInvalidCharsDetails.Visible = False
            ASJob.Details.AddDateAfter = ChkDetailsAddDateAfter.Checked
            ' For the details, the preview depends on the file name box holding a value, not on a
            ' date box.
            If Not IsDBNull(TxtDetailsFileName.EditValue) Then
                LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", ASJob.Details.DateValue)
                Try
                    Dim FullFilePath As String = Path.GetFullPath(LblDetailsFilePreview.Text)
                Catch ex As Exception
                    Me.LblInvalidCharsDetails.Visible = True
                End Try
            End If
        End If
    End Sub

    Private Sub ChkDetailsAddDateBefore_CheckedChanged(sender As Object, e As EventArgs) Handles ChkDetailsAddDateBefore.CheckedChanged
        If Not ASJob Is Nothing Then
            Me.LblInvalidCharsDetails.Visible = False
            ASJob.Details.AddDateBefore = ChkDetailsAddDateBefore.Checked
            If Not IsDBNull(TxtDetailsFileName.EditValue) Then
                LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", ASJob.Details.DateValue)
                Try
                    Dim FullFilePath As String = Path.GetFullPath(LblDetailsFilePreview.Text)
                Catch ex As Exception
                    Me.LblInvalidCharsDetails.Visible = True
                End Try
            End If
        End If
    End Sub




End Class


''' <summary>
''' The list properties start as Nothing, so callers must assign a list before adding items.
''' </summary>
Public Class SeeDataItem
    Public Property ColGroups() As List(Of ColGroup)
    Public Property RowGroups() As List(Of String)
    Public Property CellData() As List(Of String)
End Class

Public Class ColGroup
    Public Property Index() As Integer

    Public Property _ID As String
    Public Property MKey As String
    Public Property Caption As String
    Public Property DisplayName As String
    ''' <summary>
    ''' A column group can hold child groups of the same type, so the groups form a tree of any
    ''' depth.
    ''' </summary>
    Public Property ColValues As List(Of ColGroup)
    Public Property Group As String
    Public Property Name As String
End Class

Public Class RowGroup
    Public Property Index() As Integer

    Public Property _ID As String
    Public Property MKey As String
    Public Property Caption As String
    Public Property DisplayName As String
    ''' <summary>
    ''' A row group can hold child groups of the same type, so the groups form a tree of any depth.
    ''' </summary>
    Public Property RowValues As List(Of RowGroup)
    Public Property Group As String
    Public Property Name As String
End Class
End Namespace
