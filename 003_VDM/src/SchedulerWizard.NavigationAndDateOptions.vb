' Drives the scheduler wizard's page advance and keeps the job's export file-name previews up to
' date. When the user leaves a numbered parameter page or the email page, the next page's
' parameter controls are torn down and rebuilt from the report's sorted parameters, and
' CheckForEnabled decides which dependent parameters appear. Leaving the welcome page makes sure
' the job's connection profile is registered, open and current. The toolbar buttons write
' placeholder tokens into whichever text editor SelectedTXTEdit points at. The date and checkbox
' handlers copy their value into the matching ASJob section, rebuild that section's preview with
' CreateFileName, and show its warning label when Path.GetFullPath rejects the result. Option
' Compare Text makes every = and <> on strings here case-insensitive, but it does not affect
' StartsWith or Replace.
Option Compare Text

#Region "Imports"

Imports System.IO
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports Microsoft.VisualBasic.ApplicationServices

#End Region 'Imports

Partial Public Class SchedulerWizard
	Inherits DevExpress.XtraEditors.XtraForm

#Region "Public Structures"

	Partial Public Class WizardPageInfo
		''' <summary>
		''' Starts at zero. The NextClick handler resets it through ControlsAdded each time the page
		''' is rebuilt.
		''' </summary>
		Private m_ControlsAdded As Integer = 0
		Private m_Page As DevExpress.XtraWizard.WizardPage
	End Class

#End Region 'Public Structures

#Region "Wizard Navigation"

	''' <summary>
	''' e.Page is the page being left, so all of this work prepares the page that is about to be
	''' shown.
	''' </summary>
	Private Sub WizardControl1_NextClick(sender As Object, e As DevExpress.XtraWizard.WizardCommandButtonClickEventArgs) Handles WizardControl1.NextClick
		If e.Page.Name.StartsWith("Page") Or e.Page.Name = "PageEmailAndAlerts" Then
			' Runs before the parameters are sorted and tested, so the enabling checks below see
			' whatever this call has updated.
			UpdateParameterValues()
			Dim SortedParameters As List(Of ViewParameter) = SortParameters(Report.Parameters)
			Dim StartLoopCounter As Integer = 10
			' Leaving PageEmailAndAlerts always leads to page 10, which is the first parameter
			' page.
			Dim NewPageNumber As Integer = StartLoopCounter
			If Not e.Page.Name = "PageEmailAndAlerts" Then
				' Because one operand is numeric, VB's + converts the digit string to a number and
				' adds. It does not concatenate. For example, "Page3" becomes "3", 3 + 1 = 4, so
				' page 4 is rebuilt. A name with no digits after "Page" fails this conversion.
				NewPageNumber = CInt(e.Page.Name.Replace("Page", "") + 1)
			End If
			Dim CurrentWizardPage As DevExpress.XtraWizard.WizardPage = GetWizardPage(NewPageNumber)
			Dim CurrentWizardPageInfo As WizardPageInfo = GetWizardPageInfo(CurrentWizardPage)
			' The rebuilt page starts counting added controls from zero again.
			CurrentWizardPageInfo.ControlsAdded = 0
			'Clear out the controls in the page
			For CLI = CurrentWizardPage.Controls.Count - 1 To 0 Step -1
				' Only the first child named ScrollControl is emptied, and the Exit For stops the
				' search there. Its children are disposed in reverse order because disposing a
				' WinForms control removes it from its parent's collection, which would shift
				' forward indexes.
				If CurrentWizardPage.Controls(CLI).Name = "ScrollControl" Then
					For DI As Integer = CurrentWizardPage.Controls(CLI).Controls.Count - 1 To 0 Step -1
						CurrentWizardPage.Controls(CLI).Controls(DI).Dispose()
					Next
					CurrentWizardPage.Controls(CLI).Controls.Clear()
					Exit For
				End If
			Next
			' Parameters are visited in the order SortParameters returns. Controls are therefore
			' created on the page in that order.
			For PLI As Integer = 0 To SortedParameters.Count - 1
				Dim CurrentParameter As ViewParameter = SortedParameters(PLI)
				If CurrentParameter Is Nothing Then
					' A missing entry becomes an empty-named placeholder. Its PromptPage of 10
					' maps to page 19, so it can only be created when page 19 is being built, and
					' even then it must pass the same enabled checks.
					CurrentParameter = New ViewParameter With {.Name = String.Empty, .PromptPage = 10}
				End If
				' PromptPage values are 1-based relative to page 10. For example, PromptPage 1
				' gives 1 + 9 = 10 and PromptPage 3 gives 3 + 9 = 12.
				If CurrentParameter.PromptPage + 9 = NewPageNumber Then
					' A parameter tied to another one is shown only when that controlling
					' parameter currently holds the required value. Its own Enabled flag is
					' ignored on this path.
					If Not CurrentParameter.EnabledByParameter = "" Then
						If CheckForEnabled(SortedParameters, CurrentParameter.EnabledByParameter, CurrentParameter.ParameterValue) Then
							CreateParameter(CurrentParameter, CurrentWizardPage)
						End If
					Else
						' A parameter with no controlling parameter is shown only when its own
						' Enabled flag is set.
						If CurrentParameter.Enabled Then
							CreateParameter(CurrentParameter, CurrentWizardPage)
						End If
					End If
				End If
			Next
		ElseIf e.Page.Name = "WelcomePage" Then
			' Both branches end with SetConnection, so the job's profile is always the current one
			' when the wizard moves past the welcome page. A profile that is not yet registered is
			' added and opened first.
			If Not AppConnections.Exists(ASJob.ConnectionProfileName) Then
				AppConnections.AddConnection(ASJob.ConnectionProfileName)
				AppConnections.OpenConnection(ASJob.ConnectionProfileName)
				AppConnections.SetConnection(ASJob.ConnectionProfileName)
			Else
				' A registered profile is reopened only when it is closed, which avoids opening an
				' already open connection a second time.
				If Not AppConnections.ConnectionOpen(ASJob.ConnectionProfileName) Then
					AppConnections.OpenConnection(ASJob.ConnectionProfileName)
				End If
				AppConnections.SetConnection(ASJob.ConnectionProfileName)
			End If

		End If
	End Sub

	''' <summary>
	''' Returns True as soon as a parameter named ParameterName (any "?" ignored) holds
	''' ParameterValue. The comparison is case-insensitive because of Option Compare Text. If
	''' nothing matches, the function ends without a Return and VB yields False. The scan is linear,
	''' and only the first match matters.
	''' </summary>
	Private Function CheckForEnabled(SortedParameters As List(Of ViewParameter), ParameterName As String, ParameterValue As String) As Boolean
		For I As Integer = 0 To SortedParameters.Count - 1
			Dim LoopParameter As ViewParameter = SortedParameters(I)
			Dim LoopParameterValue As String = LoopParameter.Value
			' A non-"None" parameter stores its ObjectIdentifier inside its value, so it is
			' stripped before comparing. For example, Value "ID:North" with ObjectIdentifier "ID:"
			' compares as "North".
			If Not LoopParameter.DataType = "None" AndAlso LoopParameter.ObjectIdentifier <> "" Then
				LoopParameterValue = LoopParameterValue.Replace(LoopParameter.ObjectIdentifier, "")
			End If
			' `And` evaluates both sides. Both the name test and the value test run on every item.
			If LoopParameter.Name.Replace("?", "") = ParameterName And LoopParameterValue = ParameterValue Then
				Return True
			End If
		Next
	End Function

#End Region 'Wizard Navigation

#Region "Sender Tab Control Input"

#Region "Insert tab values"

	''' <summary>
	''' Inserts the token at the caret of the editor last chosen through SelectedTXTEdit. The empty
	''' Catch turns failures into a silent no-op, including when no editor has been chosen yet.
	''' </summary>
	Private Sub BtnFRXLSFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRXLSFileName.ItemClick
		Try
			SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.XLS.FileName")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Same caret insertion as the other token buttons, with a different token. Errors are
	''' swallowed.
	''' </summary>
	Private Sub BtnFRXLSFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRXLSFilePath.ItemClick
		Try
			SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.XLS.FilePath")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Same caret insertion, using the XLS full-name token.
	''' </summary>
	Private Sub BtnFRXLSFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRXLSFullName.ItemClick
		Try
			SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.XLS.FullName")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Same caret insertion, using the XLSX file-name token.
	''' </summary>
	Private Sub BtnFRXLSXFileName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRXLSXFileName.ItemClick
		Try
			SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.XLSX.FileName")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Same caret insertion, using the XLSX file-path token.
	''' </summary>
	Private Sub BtnFRXLSXFilePath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRXLSXFilePath.ItemClick
		Try
			SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.XLSX.FilePath")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Inserts the FR.XLSX.FullName token at the caret.
	''' </summary>
	Private Sub BtnFRXLSXFullPath_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnFRXLSXFullPath.ItemClick
		Try
			SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "FR.XLSX.FullName")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Same caret insertion, using the combined-export full-name token.
	''' </summary>
	Private Sub BtnCombinedExportFullName_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnCombinedExportFullName.ItemClick
		Try
			SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "CombinedExport.XLSX.FullName")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Same caret insertion, using the combined-export file-path token.
	''' </summary>
	Private Sub BtnCombinedExportFilePath_ItemClick(Sender As Object, e As ItemClickEventArgs) Handles BtnCombinedExportFilePath.ItemClick
		Try
			SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "CombinedExport.XLSX.FilePath")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Same caret insertion, using the combined-export file-name token.
	''' </summary>
	Private Sub BtnCombinedExportFileName_ItemClick(Sender As Object, e As ItemClickEventArgs) Handles BtnCombinedExportFileName.ItemClick
		Try
			SelectedTXTEdit.Text = SelectedTXTEdit.Text.Insert(SelectedTXTEdit.SelectionStart, "CombinedExport.XLSX.FileName")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Clicking the body makes it the target for the token buttons and for the body's reserved-word
	''' button.
	''' </summary>
	Private Sub TxtBody_MouseDown(sender As Object, e As MouseEventArgs) Handles TxtBody.MouseDown
		SelectedTXTEdit = Me.TxtBody
	End Sub

	''' <summary>
	''' The dialog is modal. Whatever it leaves in ReturnedValue is appended to the end of the text,
	''' not inserted at the caret.
	''' </summary>
	Private Sub BtnAddReservedWordBody_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddReservedWordBody.ItemClick
		Dim RF As New ReservedWordFormatting
		RF.ShowDialog()
		' Falls back to the body when no editor has been clicked yet, so the append below has a
		' target.
		If SelectedTXTEdit Is Nothing Then SelectedTXTEdit = TxtBody
		SelectedTXTEdit.Text = SelectedTXTEdit.Text & RF.ReturnedValue
	End Sub

	''' <summary>
	''' Always appends to the subject, whatever SelectedTXTEdit points at.
	''' </summary>
	Private Sub BtnAddReservedWordSubject_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnAddReservedWordSubject.ItemClick
		Dim RF As New ReservedWordFormatting
		RF.ShowDialog()
		TxtSubject.Text = TxtSubject.Text & RF.ReturnedValue
	End Sub

#End Region 'Insert tab values

#Region "Sender Control Logic"

	''' <summary>
	''' Does nothing while no job is loaded. A DBNull value is stored as "" and leaves the preview
	''' unchanged. Any other value is stored and then the preview is rebuilt and checked.
	''' </summary>
	Private Sub TxtDetailsDateValue_EditValueChanged(sender As Object, e As EventArgs) Handles TxtDetailsDateValue.EditValueChanged
		If ASJob Is Nothing Then
		Else
			' Hidden first, so the label reflects only the preview built below.
			Me.LblInvalidCharsDetails.Visible = False
			ASJob.Details.DateValue = If(IsDBNull(TxtDetailsDateValue.EditValue), "", TxtDetailsDateValue.EditValue)
			If IsDBNull(TxtDetailsDateValue.EditValue) Then
			Else
				Me.LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", ASJob.Details.DateValue)
				Try
					' The result is discarded. The call only tests whether the preview forms a
					' valid path, and it throws for invalid or empty paths.
					Path.GetFullPath(Me.LblDetailsFilePreview.Text)
				Catch ex As Exception
					Me.LblInvalidCharsDetails.Visible = True
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Same flow as the details date handler, applied to the FinishedReport section and its labels.
	''' </summary>
	Private Sub TxtFinishedReportDateValue_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFinishedReportDateValue.EditValueChanged
		If ASJob Is Nothing Then
		Else
			Me.LblInvalidCharsFinishedReport.Visible = False
			ASJob.FinishedReport.DateValue = If(IsDBNull(TxtFinishedReportDateValue.EditValue), "", TxtFinishedReportDateValue.EditValue)
			If IsDBNull(TxtFinishedReportDateValue.EditValue) Then
			Else
				Me.LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)
				Try
					Path.GetFullPath(Me.LblFinishedReportFilePreview.Text)
				Catch ex As Exception
					Me.LblInvalidCharsFinishedReport.Visible = True
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Same flow as the details date handler, applied to the Summary section.
	''' </summary>
	Private Sub TxtSummaryDateValue_EditValueChanged(sender As Object, e As EventArgs) Handles TxtSummaryDateValue.EditValueChanged
		If ASJob Is Nothing Then
		Else
			Me.LblInvalidCharsSummary.Visible = False
			ASJob.Summary.DateValue = If(IsDBNull(TxtSummaryDateValue.EditValue), "", TxtSummaryDateValue.EditValue)
			If IsDBNull(TxtSummaryDateValue.EditValue) Then
			Else
				Me.LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
				Try
					Path.GetFullPath(Me.LblSummaryFilePreview.Text)
				Catch ex As Exception
					Me.LblInvalidCharsSummary.Visible = True
				End Try
			End If

		End If
	End Sub

	''' <summary>
	''' Same flow as the details date handler, applied to the Chart section.
	''' </summary>
	Private Sub TxtChartDateValue_EditValueChanged(sender As Object, e As EventArgs) Handles TxtChartDateValue.EditValueChanged
		If ASJob Is Nothing Then
		Else
			Me.LblInvalidCharsChart.Visible = False
			ASJob.Chart.DateValue = If(IsDBNull(TxtChartDateValue.EditValue), "", TxtChartDateValue.EditValue)
			If IsDBNull(TxtChartDateValue.EditValue) Then
			Else
				Me.LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", ASJob.Chart.DateValue)
				Try
					Path.GetFullPath(Me.LblChartFilePreview.Text)
				Catch ex As Exception
					Me.LblInvalidCharsChart.Visible = True
				End Try
			End If

		End If
	End Sub

	''' <summary>
	''' Same flow as the details date handler, applied to the Pivot section.
	''' </summary>
	Private Sub TxtPivotDateValue_EditValueChanged(sender As Object, e As EventArgs) Handles TxtPivotDateValue.EditValueChanged
		If ASJob Is Nothing Then
		Else
			Me.LblInvalidCharsPivot.Visible = False
			ASJob.Pivot.DateValue = If(IsDBNull(TxtPivotDateValue.EditValue), "", TxtPivotDateValue.EditValue)
			If IsDBNull(TxtPivotDateValue.EditValue) Then
			Else
				Me.LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
				Try
					Path.GetFullPath(Me.LblPivotFilePreview.Text)
				Catch ex As Exception
					Me.LblInvalidCharsPivot.Visible = True
				End Try
			End If

		End If
	End Sub

	''' <summary>
	''' Stores the flag first, so the rebuilt preview uses it. The preview is refreshed only when
	''' the chart date value editor is not DBNull.
	''' </summary>
	Private Sub ChkChartAddDateAfter_CheckedChanged(sender As Object, e As EventArgs) Handles ChkChartAddDateAfter.CheckedChanged
		If ASJob Is Nothing Then
		Else
			Me.LblInvalidCharsChart.Visible = False
			ASJob.Chart.AddDateAfter = ChkChartAddDateAfter.Checked
			If IsDBNull(TxtChartDateValue.EditValue) Then
			Else
				Me.LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", ASJob.Chart.DateValue)
				Try
					Path.GetFullPath(Me.LblChartFilePreview.Text)
				Catch ex As Exception
					Me.LblInvalidCharsChart.Visible = True
				End Try
			End If

		End If
	End Sub

	''' <summary>
	''' Same as the chart date-after handler, but it stores the date-before flag.
	''' </summary>
	Private Sub ChkChartAddDateBefore_CheckedChanged(sender As Object, e As EventArgs) Handles ChkChartAddDateBefore.CheckedChanged
		If ASJob Is Nothing Then
		Else
			Me.LblInvalidCharsChart.Visible = False
			ASJob.Chart.AddDateBefore = ChkChartAddDateBefore.Checked
			If IsDBNull(TxtChartDateValue.EditValue) Then
			Else
				Me.LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", ASJob.Chart.DateValue)
				Try
					Path.GetFullPath(Me.LblChartFilePreview.Text)
				Catch ex As Exception
					Me.LblInvalidCharsChart.Visible = True
				End Try
			End If

		End If
	End Sub

	''' <summary>
	''' Stores the flag, then refreshes the preview only when the finished-report date format editor
	''' is not DBNull.
	''' </summary>
	Private Sub ChkFinishedReportAddDateAfter_CheckedChanged(sender As Object, e As EventArgs) Handles ChkFinishedReportAddDateAfter.CheckedChanged
		If ASJob Is Nothing Then
		Else
			Me.LblInvalidCharsFinishedReport.Visible = False
			ASJob.FinishedReport.AddDateAfter = ChkFinishedReportAddDateAfter.Checked
			If IsDBNull(TxtFinishedReportDateFormat.EditValue) Then
			Else
				Me.LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)
				Try
					Path.GetFullPath(Me.LblFinishedReportFilePreview.Text)
				Catch ex As Exception
					Me.LblInvalidCharsFinishedReport.Visible = True
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Same as the finished-report date-after handler, but it stores the date-before flag.
	''' </summary>
	Private Sub ChkFinishedReportAddDateBefore_CheckedChanged(sender As Object, e As EventArgs) Handles ChkFinishedReportAddDateBefore.CheckedChanged
		If ASJob Is Nothing Then
		Else
			Me.LblInvalidCharsFinishedReport.Visible = False
			ASJob.FinishedReport.AddDateBefore = ChkFinishedReportAddDateBefore.Checked
			If IsDBNull(TxtFinishedReportDateFormat.EditValue) Then
			Else
				Me.LblFinishedReportFilePreview.Text = ASJob.CreateFileName(ASJob.FinishedReport.FileName, ASJob.FinishedReport.ExportLocation, ASJob.FinishedReport.AddDateBefore, ASJob.FinishedReport.AddDateAfter, ASJob.FinishedReport.DateFormat, "", ASJob.FinishedReport.DateValue)
				Try
					Path.GetFullPath(Me.LblFinishedReportFilePreview.Text)
				Catch ex As Exception
					Me.LblInvalidCharsFinishedReport.Visible = True
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Stores the flag, then refreshes the preview only when the pivot date format editor is not
	''' DBNull.
	''' </summary>
	Private Sub ChkPivotAddDateAfter_CheckedChanged(sender As Object, e As EventArgs) Handles ChkPivotAddDateAfter.CheckedChanged
		If ASJob Is Nothing Then
		Else
			Me.LblInvalidCharsPivot.Visible = False
			ASJob.Pivot.AddDateAfter = ChkPivotAddDateAfter.Checked
			If IsDBNull(TxtPivotDateFormat.EditValue) Then
			Else
				Me.LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
				Try
					Path.GetFullPath(Me.LblPivotFilePreview.Text)
				Catch ex As Exception
					Me.LblInvalidCharsPivot.Visible = True
				End Try
			End If

		End If
	End Sub

	''' <summary>
	''' Same as the pivot date-after handler, but it stores the date-before flag.
	''' </summary>
	Private Sub ChkPivotAddDateBefore_CheckedChanged(sender As Object, e As EventArgs) Handles ChkPivotAddDateBefore.CheckedChanged
		If ASJob Is Nothing Then
		Else
			Me.LblInvalidCharsPivot.Visible = False
			ASJob.Pivot.AddDateBefore = ChkPivotAddDateBefore.Checked
			If IsDBNull(TxtPivotDateFormat.EditValue) Then
			Else
				Me.LblPivotFilePreview.Text = ASJob.CreateFileName(ASJob.Pivot.FileName, ASJob.Pivot.ExportLocation, ASJob.Pivot.AddDateBefore, ASJob.Pivot.AddDateAfter, ASJob.Pivot.DateFormat, "", ASJob.Pivot.DateValue)
				Try
					Path.GetFullPath(Me.LblPivotFilePreview.Text)
				Catch ex As Exception
					Me.LblInvalidCharsPivot.Visible = True
				End Try
			End If

		End If
	End Sub

	''' <summary>
	''' Stores the flag, then refreshes the preview only when the summary date format editor is not
	''' DBNull.
	''' </summary>
	Private Sub ChkSummaryAddDateAfter_CheckedChanged(sender As Object, e As EventArgs) Handles ChkSummaryAddDateAfter.CheckedChanged
		If ASJob Is Nothing Then
		Else
			Me.LblInvalidCharsSummary.Visible = False
			ASJob.Summary.AddDateAfter = ChkSummaryAddDateAfter.Checked
			If IsDBNull(TxtSummaryDateFormat.EditValue) Then
			Else
				Me.LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
				Try
					Path.GetFullPath(Me.LblSummaryFilePreview.Text)
				Catch ex As Exception
					Me.LblInvalidCharsSummary.Visible = True
				End Try
			End If

		End If
	End Sub

	''' <summary>
	''' Same as the summary date-after handler, but it stores the date-before flag.
	''' </summary>
	Private Sub ChkSummaryAddDateBefore_CheckedChanged(sender As Object, e As EventArgs) Handles ChkSummaryAddDateBefore.CheckedChanged
		If ASJob Is Nothing Then
		Else
			Me.LblInvalidCharsSummary.Visible = False
			ASJob.Summary.AddDateBefore = ChkSummaryAddDateBefore.Checked
			If IsDBNull(TxtSummaryDateFormat.EditValue) Then
			Else
				Me.LblSummaryFilePreview.Text = ASJob.CreateFileName(ASJob.Summary.FileName, ASJob.Summary.ExportLocation, ASJob.Summary.AddDateBefore, ASJob.Summary.AddDateAfter, ASJob.Summary.DateFormat, "", ASJob.Summary.DateValue)
				Try
					Path.GetFullPath(Me.LblSummaryFilePreview.Text)
				Catch ex As Exception
					Me.LblInvalidCharsSummary.Visible = True
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Stores the flag, then refreshes the preview only when the details file-name editor is not
	''' DBNull.
	''' </summary>
	Private Sub ChkDetailsAddDateAfter_CheckedChanged(sender As Object, e As EventArgs) Handles ChkDetailsAddDateAfter.CheckedChanged
		If ASJob Is Nothing Then
		Else
			Me.LblInvalidCharsDetails.Visible = False
			ASJob.Details.AddDateAfter = ChkDetailsAddDateAfter.Checked
			If IsDBNull(TxtDetailsFileName.EditValue) Then
			Else
				Me.LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", ASJob.Details.DateValue)
				Try
					Path.GetFullPath(Me.LblDetailsFilePreview.Text)
				Catch ex As Exception
					Me.LblInvalidCharsDetails.Visible = True
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Same as the details date-after handler, but it stores the date-before flag.
	''' </summary>
	Private Sub ChkDetailsAddDateBefore_CheckedChanged(sender As Object, e As EventArgs) Handles ChkDetailsAddDateBefore.CheckedChanged
		If ASJob Is Nothing Then
		Else
			Me.LblInvalidCharsDetails.Visible = False
			ASJob.Details.AddDateBefore = ChkDetailsAddDateBefore.Checked
			If IsDBNull(TxtDetailsFileName.EditValue) Then
			Else
				Me.LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", ASJob.Details.DateValue)
				Try
					Path.GetFullPath(Me.LblDetailsFilePreview.Text)
				Catch ex As Exception
					Me.LblInvalidCharsDetails.Visible = True
				End Try
			End If
		End If
	End Sub

#End Region 'Sender Control Logic

#End Region

End Class
