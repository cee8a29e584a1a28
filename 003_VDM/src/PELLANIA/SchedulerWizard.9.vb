' Handles the scheduler wizard's toolbar clicks on its memo fields, builds parameter prompt pages
' as the user moves forward through the wizard, opens the job's named connection when the
' connections page is left, and refreshes export file-name previews when a date changes.
' CurrentText links the token and reserved-word buttons to the memo chosen by a TxtBody MouseDown.
' NextClick loads the view's parameters, clears the next page's FlowLayoutPanel1 and refills it
' through AddViewParameter, with CheckEnabledParameter deciding which dependent prompts appear.
' The five date handlers share one pattern: store the date in the matching ASJob section, rebuild
' the preview with CreateFileName, and show a warning when the path cannot be resolved. Option
' Compare Text makes the = and <> string tests here case-insensitive, while the String methods
' StartsWith and Replace stay case-sensitive.
Option Compare Text

Imports DevExpress.XtraBars
Imports DevExpress.XtraWizard
Imports Common

Namespace PELLANIA
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Memo that the token and body reserved-word buttons write into; it stays Nothing until
    ''' TxtBody gets a MouseDown or the body reserved-word button sets it, and nothing here sets it
    ''' back to Nothing.
    ''' </summary>
    Dim CurrentText As DevExpress.XtraEditors.MemoEdit

    ''' <summary>
    ''' Each token handler edits CurrentText at its caret through SelectionStart; while CurrentText
    ''' is still Nothing the resulting exception is swallowed by the empty Catch, so a click before
    ''' any memo is chosen leaves everything unchanged.
    ''' </summary>
    Private Sub BtnFRPDFFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRPDFFileName.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRPDFFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRPDFFilePath.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRPDFFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRPDFFullName.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRRTFFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRRTFFilePath.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRRTFFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRRTFFullName.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRRTFFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRRTFFileName.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRTextFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRTextFileName.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRTextFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRTextFilePath.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRTextFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRTextFullName.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRXLSFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRXLSFileName.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRXLSFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRXLSFilePath.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRXLSFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRXLSFullName.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRXLSXFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRXLSXFileName.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRXLSXFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRXLSXFilePath.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnFRXLSXFullPath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRXLSXFullPath.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The combined-export buttons follow the same caret-insert pattern and share the same silent
    ''' handling when no memo is chosen.
    ''' </summary>
    Private Sub BtnCombinedExportFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnCombinedExportFullName.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnCombinedExportFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnCombinedExportFilePath.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BtnCombinedExportFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnCombinedExportFileName.ItemClick
        Try
            CurrentText.Text = CurrentText.Text.Insert(CurrentText.SelectionStart, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub WizardControl1_NextClick(sender As Object, e As WizardCommandButtonClickEventArgs) Handles WizardControl1.NextClick
        ' Numbered parameter pages match by prefix, and the return page is tested separately
        ' because its name does not begin with that prefix; Or evaluates both tests, which is
        ' harmless here.
        If e.Page.Name.StartsWith("WizParametersPage") Or e.Page.Name = "WizOnReturnParametersPage" Then

            AssignParameters()

            Dim Parameters As List(Of ViewParameter) = LoadParametersCollection(CurrentView.Parameters)
            ' The return page targets page 10, and a numbered page targets its own suffix plus
            ' one. For example, "WizParametersPage11" becomes "11", CDbl gives 11, and CurrentPage
            ' is 12. A non-numeric suffix makes CDbl throw, and nothing here catches it.
            Dim CurrentPage As Integer = 10
            If e.Page.Name <> "WizOnReturnParametersPage" Then
                CurrentPage = CInt(CDbl(e.Page.Name.Replace("WizParametersPage", "")) + 1)
            End If
            Dim Page As WizardPage = LoadParameterPage(CurrentPage)
            Dim Info As WizardPageInfo = GetWizardPageInfo(Page)
            ' The page's added-control count is reset before the panel is rebuilt, so the count
            ' restarts at zero each time the page is refilled.
            Info.ControlsAdded = 0
            ' Scans the page's direct children from the end and clears only the first
            ' FlowLayoutPanel1 it finds (name matched case-insensitively). This removes prompts
            ' left from an earlier visit before the new ones are added.
            For x As Integer = Page.Controls.Count - 1 To 0 Step -1
                Dim cntrl As Control = Page.Controls(x)
                If cntrl.Name = "FlowLayoutPanel1" Then
                    cntrl.Controls.Clear()
                    Exit For
                End If
            Next
            For x As Integer = 0 To Parameters.Count - 1
                Dim ViewParameter As ViewParameter = Parameters(x)
                ' A Nothing entry becomes a placeholder with a blank name and PromptPage 10, so it
                ' can match only CurrentPage 19.
                If ViewParameter Is Nothing Then
                    Dim NewParameter As New ViewParameter() With {.Name = String.Empty, .PromptPage = 10}
                    ViewParameter = NewParameter
                End If

                ' PromptPage is offset by 9 from the page number. For CurrentPage 12, only
                ' parameters with PromptPage 3 are added; for the return page (10), only those
                ' with PromptPage 1.
                If ViewParameter.PromptPage + 9 = CurrentPage Then
                    ' A parameter with EnabledByParameter set is shown only when
                    ' CheckEnabledParameter finds the controlling parameter holding this
                    ' parameter's ParameterValue; its own Enabled flag is not consulted in that
                    ' case.
                    If ViewParameter.EnabledByParameter <> "" Then
                        If CheckEnabledParameter(Parameters, ViewParameter.EnabledByParameter, ViewParameter.ParameterValue) = True Then
                            AddViewParameter(ViewParameter, Page)
                        End If
                    Else
                        If ViewParameter.Enabled = True Then
                            AddViewParameter(ViewParameter, Page)
                        End If
                    End If
                End If

            Next
        ElseIf e.Page.Name = "WizConnectionsPage" Then
            ' Leaving the connections page makes the job's profile current in LinkDataSource. A
            ' profile not yet known is added, opened and selected; a known one is opened only if
            ' it is closed, and then selected.
            If Not LinkDataSource.Exists(ASJob.ConnectionProfileName) Then
                LinkDataSource.AddConnection(ASJob.ConnectionProfileName)
                Dim b As Boolean = LinkDataSource.OpenConnection(ASJob.ConnectionProfileName)
                LinkDataSource.SetConnection(ASJob.ConnectionProfileName)
            Else
                If Not LinkDataSource.ConnectionOpen(ASJob.ConnectionProfileName) Then
                    LinkDataSource.OpenConnection(ASJob.ConnectionProfileName)
                End If
                LinkDataSource.SetConnection(ASJob.ConnectionProfileName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Linear scan that returns True at the first parameter whose name, minus the form's
    ''' ObjectIdentifier, equals ParameterName and whose Value, minus its own ObjectIdentifier when
    ''' that is non-empty, equals ParameterValue. It returns False when none match, including for an
    ''' empty list. Because And does not short-circuit, the value side is computed for every entry,
    ''' not only for name matches.
    ''' </summary>
    Private Function CheckEnabledParameter(ViewParameters As List(Of ViewParameter), ParameterName As String, ParameterValue As String) As Boolean
        For x As Integer = 0 To ViewParameters.Count - 1
            Dim VP As ViewParameter = ViewParameters(x)
            ' The = tests are case-insensitive under Option Compare Text, but Replace strips
            ' identifiers case-sensitively. For example, with a form identifier "X", the name
            ' "XRegion" compares as "Region", so a ParameterName of "region" also matches.
            If VP.Name.Replace(ObjectIdentifier, "") = ParameterName And If(VP.ObjectIdentifier = "", VP.Value, VP.Value.Replace(VP.ObjectIdentifier, "")) = ParameterValue Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Makes the body CurrentText, the target of the token buttons. The body reserved-word button
    ''' does the same when the body has not been clicked yet.
    ''' </summary>
    Private Sub TxtBody_MouseDown(sender As Object, e As MouseEventArgs) Handles TxtBody.MouseDown
        CurrentText = TxtBody
    End Sub

    Private Sub BtnAddReservedWordBody_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddReservedWordBody.ItemClick
        Dim RWF As New ReservedWordFormatting
        RWF.ShowDialog()

        ' Falls back to the body memo when no memo has been clicked yet.
        If CurrentText Is Nothing Then CurrentText = TxtBody
        ' The dialog's ReturnedValue is appended at the end of the text, not at the caret, and
        ' this happens however the dialog was closed, because its result is not checked.
        CurrentText.Text = CurrentText.Text & RWF.ReturnedValue

    End Sub

    Private Sub BtnAddReservedWordSubject_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddReservedWordSubject.ItemClick
        Dim RWF As New ReservedWordFormatting
        RWF.ShowDialog()

        ' The subject always receives the value directly, independent of CurrentText.
        TxtSubject.Text = TxtSubject.Text & RWF.ReturnedValue

    End Sub

    ''' <summary>
    ''' Does nothing until ASJob is assigned. It hides the warning first and stores the date as a
    ''' string, where DBNull becomes empty and other values go through CStr. It rebuilds the preview
    ''' from the Details settings only when a date is present, so clearing the date keeps the
    ''' previous preview text.
    ''' </summary>
    Private Sub TxtDetailsDateValue_EditValueChanged(sender As Object, e As EventArgs) Handles TxtDetailsDateValue.EditValueChanged
        If Not ASJob Is Nothing Then
            LblInvalidCharsDetails.Visible = False
            ASJob.Details.DateValue = If(IsDBNull(TxtDetailsDateValue.EditValue), "", CStr(TxtDetailsDateValue.EditValue))
            If Not IsDBNull(TxtDetailsDateValue.EditValue) Then
                LblDetailsFilePreview.Text = CStr(ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", ASJob.Details.DateValue))
                Try
                    ' GetFullPath is used only as a validity check; its result is discarded, and
                    ' any exception it throws for the generated name makes the invalid-characters
                    ' label visible.
                    Dim g = IO.Path.GetFullPath(LblDetailsFilePreview.Text)
                Catch ex As Exception
                    LblInvalidCharsDetails.Visible = True
                End Try
            End If

        End If
    End Sub
    ''' <summary>
    ''' Same steps as the Details handler, applied to the FinishedReport section and its own preview
    ''' and warning labels.
    ''' </summary>
    Private Sub TxtFinishedReportDateValue_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFinishedReportDateValue.EditValueChanged
        If Not ASJob Is Nothing Then
            LblInvalidCharsFinishedReport.Visible = False
            ASJob.FinishedReport.DateValue = If(IsDBNull(TxtFinishedReportDateValue.EditValue), "", CStr(TxtFinishedReportDateValue.EditValue))
            If Not IsDBNull(TxtFinishedReportDateValue.EditValue) Then
                LblFinishedReportFilePreview.Text = CStr(ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue))
                Try
                    Dim g = IO.Path.GetFullPath(LblFinishedReportFilePreview.Text)
                Catch ex As Exception
                    LblInvalidCharsFinishedReport.Visible = True
                End Try
            End If
        End If

    End Sub
    ''' <summary>
    ''' Same steps as the Details handler, applied to the Summary section and its labels.
    ''' </summary>
    Private Sub TxtSummaryDateValue_EditValueChanged(sender As Object, e As EventArgs) Handles TxtSummaryDateValue.EditValueChanged
        If Not ASJob Is Nothing Then
            LblInvalidCharsSummary.Visible = False
            ASJob.Summary.DateValue = If(IsDBNull(TxtSummaryDateValue.EditValue), "", CStr(TxtSummaryDateValue.EditValue))
            If Not IsDBNull(TxtSummaryDateValue.EditValue) Then
                LblSummaryFilePreview.Text = CStr(ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue))
                Try
                    Dim g = IO.Path.GetFullPath(LblSummaryFilePreview.Text)
                Catch ex As Exception
                    LblInvalidCharsSummary.Visible = True
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same steps as the Details handler, applied to the Chart section and its labels.
    ''' </summary>
    Private Sub TxtChartDateValue_EditValueChanged(sender As Object, e As EventArgs) Handles TxtChartDateValue.EditValueChanged
        If Not ASJob Is Nothing Then
            LblInvalidCharsChart.Visible = False
            ASJob.Chart.DateValue = If(IsDBNull(TxtChartDateValue.EditValue), "", CStr(TxtChartDateValue.EditValue))
            If Not IsDBNull(TxtChartDateValue.EditValue) Then
                LblChartFilePreview.Text = CStr(ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", ASJob.Chart.DateValue))
                Try
                    Dim g = IO.Path.GetFullPath(LblChartFilePreview.Text)
                Catch ex As Exception
                    LblInvalidCharsChart.Visible = True
                End Try
            End If

        End If
    End Sub
    ''' <summary>
    ''' Same steps as the Details handler, applied to the Pivot section and its labels.
    ''' </summary>
    Private Sub TxtPivotDateValue_EditValueChanged(sender As Object, e As EventArgs) Handles TxtPivotDateValue.EditValueChanged
        If Not ASJob Is Nothing Then
            LblInvalidCharsPivot.Visible = False
            ASJob.Pivot.DateValue = If(IsDBNull(TxtPivotDateValue.EditValue), "", CStr(TxtPivotDateValue.EditValue))
            If Not IsDBNull(TxtPivotDateValue.EditValue) Then
                LblPivotFilePreview.Text = CStr(ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue))
                Try
                    Dim g = IO.Path.GetFullPath(LblPivotFilePreview.Text)
                Catch ex As Exception
                    LblInvalidCharsPivot.Visible = True
                End Try
            End If
        End If
    End Sub
End Class
End Namespace
