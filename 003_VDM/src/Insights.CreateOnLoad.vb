' Restores one saved Insights pane when a page loads. It takes a row describing the pane and finds
' the matching scheduled job, view and execution. It records them on the pane's settings, then
' rebuilds the pane's grid, pivot, chart, visualization or finished report from the data saved for
' that execution. Jobs are opened from the Insights directory at most once and kept in LoadedJobs,
' and later rows for the same schedule reuse that SchedulerJob through JobOpened and
' GetScheduleJob. With Option Compare Text, every string equality test below ignores case,
' including the Select Case on the control type.
Option Compare Text

Imports System.IO
Imports DevExpress.AIIntegration.Blazor.Chat
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.Data
Imports DevExpress.Data.Mask
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraCharts
Imports DevExpress.XtraCharts.Native
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Menu
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPivotGrid.Data
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Preview
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraVerticalGrid.Rows
Imports Markdig

Partial Public Class Insights
	Inherits DevExpress.XtraBars.Ribbon.RibbonForm

	''' <summary>
	''' The row's columns are read by position: 3 is the pane name, 4 the control type, 5 the
	''' schedule folder, 6 the execution's job name and 8 the view name. When LoadDataFromFile is
	''' False, the pane is only bound to its schedule, view and execution, and nothing is built. A
	''' control type that matches no case does nothing beyond hiding the print items.
	''' </summary>
	Private Sub CreateOnLoad(ByVal InsightsRow As DataRow, Optional ByVal LoadDataFromFile As Boolean = True)
		' Ribbon print state is reset first. Only the DetailGrid case turns the print preview
		' button back on, so every other control type ends with it hidden.
		RibbonPage2.Visible = False
		PrintPreviewStaticItem1.Visibility = BarItemVisibility.Never
		BtnPrintPreview.Visibility = BarItemVisibility.Never
		' Because of Option Compare Text, a value of "detailgrid" selects the same case as
		' "DetailGrid".
		Select Case InsightsRow(4)
			Case "DetailGrid"
				Dim ScheduleJob As New SchedulerJob
				' Reuse the job already opened for this schedule's Layout path, or open it and add
				' it to LoadedJobs. Two panes on the same schedule then share one SchedulerJob
				' instead of opening the layout twice.
				If JobOpened(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout") Then
					ScheduleJob = GetScheduleJob(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout")
				Else
					ScheduleJob.Open(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout")
					LoadedJobs.Add(ScheduleJob)
				End If
				' Only detail grids offer print preview, and the button is shown even if no view,
				' execution or pane matches below.
				BtnPrintPreview.Visibility = BarItemVisibility.Always
				For Each SchedulerView In ScheduleJob.Views
					' Views are held as file paths, so only the file name without extension is
					' compared. A stored path ending in Weekly plus any extension matches a column
					' 8 value of Weekly.
					If Path.GetFileNameWithoutExtension(SchedulerView.View) = InsightsRow(8) Then
						For Each Execution In SchedulerView.Executions
							If Execution.JobName = InsightsRow(6) Then
								' Every pane on the selected page that carries the row's name is
								' tried. A pane whose control is not found in CurrentPageOnLoad is
								' skipped, and the search moves on to the next pane.
								For Each InsightsPane In Settings.SelectedPage.Panes
									If InsightsRow(3) = InsightsPane.Name Then
										Dim ControlToRun As Control = ReturnControl(CurrentPageOnLoad, InsightsRow(3))
										If Not IsNothing(ControlToRun) Then
											SelectedControl = ControlToRun
											' These pane fields are set before the
											' LoadDataFromFile check, so the binding is kept even
											' when no data is loaded. LoadData below is given
											' these same values.
											InsightsPane.Execution = InsightsRow(6)
											InsightsPane.Schedule = InsightsRow(5)
											InsightsPane.View = InsightsRow(8)
											InsightsPane.ControlType = "DetailGrid"
											' Leaving the pane loop here skips building the
											' control. The Exit For after the loop then also ends
											' the execution search.
											If Not LoadDataFromFile Then Exit For
											' The layout comes from the view's own Layout folder
											' under the schedule folder. Its Position is reset to
											' 0 before the grid is built from it.
											Dim ViewInfo = CustomView.LoadView(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\" & InsightsRow(8) & "\Layout", False, True, Nothing)
											ViewInfo.DVGDetails.Position = 0
											Dim Ds As DataSet = LoadData(InsightsPane, InsightsPane.Schedule, InsightsPane.View, InsightsPane.Execution)
											' DetailGrid shows the first table of the loaded
											' DataSet, while SummaryGrid shows the second.
											CreateGrid(True, ViewInfo.DVGDetails, Ds.Tables(0))
											Exit For
										End If
									End If
								Next
								' Only the first execution with the row's job name is used,
								' whether or not a pane matched. The outer view loop is not left,
								' so a second view with the same file name would be processed as
								' well.
								Exit For
							End If
						Next
					End If
				Next
			Case "SummaryGrid"
				Dim ScheduleJob As New SchedulerJob
				If JobOpened(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout") Then
					ScheduleJob = GetScheduleJob(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout")
				Else
					ScheduleJob.Open(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout")
					LoadedJobs.Add(ScheduleJob)
				End If
				For Each SchedulerView In ScheduleJob.Views
					If Path.GetFileNameWithoutExtension(SchedulerView.View) = InsightsRow(8) Then
						For Each Execution In SchedulerView.Executions
							If Execution.JobName = InsightsRow(6) Then
								For Each InsightsPane In Settings.SelectedPage.Panes
									If InsightsRow(3) = InsightsPane.Name Then
										Dim ControlToRun As Control = ReturnControl(CurrentPageOnLoad, InsightsRow(3))
										If Not IsNothing(ControlToRun) Then
											SelectedControl = ControlToRun
											InsightsPane.Execution = InsightsRow(6)
											InsightsPane.Schedule = InsightsRow(5)
											InsightsPane.View = InsightsRow(8)
											InsightsPane.ControlType = "SummaryGrid"
											If Not LoadDataFromFile Then Exit For
											Dim ViewInfo = CustomView.LoadView(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\" & InsightsRow(8) & "\Layout", False, True, Nothing)
											ViewInfo.DVGSummary.Position = 0
											Dim Ds As DataSet = LoadData(InsightsPane, InsightsPane.Schedule, InsightsPane.View, InsightsPane.Execution)
											' The summary is the second table, so Ds must hold at
											' least two tables or this index throws.
											CreateGrid(True, ViewInfo.DVGSummary, Ds.Tables(1))
											Exit For
										End If
									End If
								Next
								Exit For
							End If
						Next
					End If
				Next
			Case "PivotGrid"
				Dim ScheduleJob As New SchedulerJob
				If JobOpened(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout") Then
					ScheduleJob = GetScheduleJob(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout")
				Else
					ScheduleJob.Open(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout")
					LoadedJobs.Add(ScheduleJob)
				End If
				For Each SchedulerView In ScheduleJob.Views
					If Path.GetFileNameWithoutExtension(SchedulerView.View) = InsightsRow(8) Then
						For Each Execution In SchedulerView.Executions
							If Execution.JobName = InsightsRow(6) Then
								For Each InsightsPane In Settings.SelectedPage.Panes
									If InsightsRow(3) = InsightsPane.Name Then
										Dim ControlToRun As Control = ReturnControl(CurrentPageOnLoad, InsightsRow(3))
										If Not IsNothing(ControlToRun) Then
											SelectedControl = ControlToRun
											InsightsPane.Execution = InsightsRow(6)
											InsightsPane.Schedule = InsightsRow(5)
											InsightsPane.View = InsightsRow(8)
											InsightsPane.ControlType = "PivotGrid"
											If Not LoadDataFromFile Then Exit For
											Dim ViewInfo = CustomView.LoadView(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\" & InsightsRow(8) & "\Layout", False, True, Nothing)
											ViewInfo.PivotInfo.Position = 0
											Dim Ds As DataSet = LoadData(InsightsPane, InsightsPane.Schedule, InsightsPane.View, InsightsPane.Execution)
											' Pivots are built from the detail table at index 0.
											CreatePivot(True, ViewInfo.PivotInfo, Ds.Tables(0))
											Exit For
										End If
									End If
								Next
								Exit For
							End If
						Next
					End If
				Next
			Case "Chart"
				Dim ScheduleJob As New SchedulerJob
				If JobOpened(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout") Then
					ScheduleJob = GetScheduleJob(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout")
				Else
					ScheduleJob.Open(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout")
					LoadedJobs.Add(ScheduleJob)
				End If
				For Each SchedulerView In ScheduleJob.Views
					If Path.GetFileNameWithoutExtension(SchedulerView.View) = InsightsRow(8) Then
						For Each Execution In SchedulerView.Executions
							If Execution.JobName = InsightsRow(6) Then
								For Each InsightsPane In Settings.SelectedPage.Panes
									If InsightsRow(3) = InsightsPane.Name Then
										Dim ControlToRun As Control = ReturnControl(CurrentPageOnLoad, InsightsRow(3))
										If Not IsNothing(ControlToRun) Then
											SelectedControl = ControlToRun
											InsightsPane.Execution = InsightsRow(6)
											InsightsPane.Schedule = InsightsRow(5)
											InsightsPane.View = InsightsRow(8)
											InsightsPane.ControlType = "Chart"
											If Not LoadDataFromFile Then Exit For
											Dim ViewInfo = CustomView.LoadView(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\" & InsightsRow(8) & "\Layout", False, True, Nothing)
											ViewInfo.ChartInfo.Position = 0
											Dim TempDs As New DataSet
											Dim Ds As DataSet = LoadData(InsightsPane, InsightsPane.Schedule, InsightsPane.View, InsightsPane.Execution)
											' Tables are copied because a DataTable can belong to
											' only one DataSet. Renaming the copies to Details and
											' Summary leaves the names in Ds unchanged.
											Dim DT As DataTable = Ds.Tables(0).Copy
											Dim DT1 As DataTable = Ds.Tables(1).Copy
											DT.TableName = "Details"
											DT1.TableName = "Summary"
											TempDs.Tables.Add(DT)
											TempDs.Tables.Add(DT1)
											CreateChart(True, ViewInfo.ChartInfo, TempDs)
											Exit For
										End If
									End If
								Next
								Exit For
							End If
						Next
					End If
				Next
			Case "Visualization"
				Dim ScheduleJob As New SchedulerJob
				If JobOpened(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout") Then
					ScheduleJob = GetScheduleJob(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout")
				Else
					ScheduleJob.Open(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout")
					LoadedJobs.Add(ScheduleJob)
				End If
				For Each SchedulerView In ScheduleJob.Views
					If Path.GetFileNameWithoutExtension(SchedulerView.View) = InsightsRow(8) Then
						For Each Execution In SchedulerView.Executions
							If Execution.JobName = InsightsRow(6) Then
								For Each InsightsPane In Settings.SelectedPage.Panes
									If InsightsRow(3) = InsightsPane.Name Then
										Dim ControlToRun As Control = ReturnControl(CurrentPageOnLoad, InsightsRow(3))
										If Not IsNothing(ControlToRun) Then
											SelectedControl = ControlToRun
											InsightsPane.Execution = InsightsRow(6)
											InsightsPane.Schedule = InsightsRow(5)
											InsightsPane.View = InsightsRow(8)
											InsightsPane.ControlType = "Visualization"
											If Not LoadDataFromFile Then Exit For
											Dim ViewInfo = CustomView.LoadView(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\" & InsightsRow(8) & "\Layout", False, True, Nothing)
											ViewInfo.ChartInfo.Position = 0
											Dim Ds As DataSet = LoadData(InsightsPane, InsightsPane.Schedule, InsightsPane.View, InsightsPane.Execution)
											Dim TempDs As New DataSet
											' When IsVoV is set, the tables handed on depend on
											' VoVOption and the UnionAll setting. Otherwise the
											' same Details and Summary pair as for charts is
											' built.
											If ViewInfo.IsVoV Then
												If ViewInfo.VoVOption = "BuildDataSet" Then
													' Below when true we want to handle the mergecols in the BuilDataSet and set up 1 table not 2 tables(details and summary)
													If ViewInfo.VoVSettings.UnionAll Then
														' MergeColumns is read from GlobalVars.RunInfo, not
														' from ViewInfo. When it is True, no table is added
														' here and TempDs reaches CreateViz with no tables.
														If Not GlobalVars.RunInfo.VoV.VoVSettings.MergeColumns Then
															TempDs.Tables.Add(Ds.Tables(0).Copy)
														End If
													Else
														' Without UnionAll, every loaded table is copied
														' under its existing name. A loaded DataSet with
														' three tables therefore yields three tables, not a
														' renamed pair.
														For Each DT As DataTable In Ds.Tables
															TempDs.Tables.Add(DT.Copy)
														Next
													End If
												Else
													Dim DT As DataTable = Ds.Tables(0).Copy
													Dim DT1 As DataTable = Ds.Tables(1).Copy
													DT.TableName = "Details"
													DT1.TableName = "Summary"
													TempDs.Tables.Add(DT)
													TempDs.Tables.Add(DT1)
												End If
											Else
												Dim DT As DataTable = Ds.Tables(0).Copy
												Dim DT1 As DataTable = Ds.Tables(1).Copy
												DT.TableName = "Details"
												DT1.TableName = "Summary"
												TempDs.Tables.Add(DT)
												TempDs.Tables.Add(DT1)
											End If
											' CreateViz receives the whole ViewInfo alongside its
											' Visualize settings and the assembled tables.
											CreateViz(True, ViewInfo.Visualize, TempDs, ViewInfo)
											Exit For
										End If
									End If
								Next
								Exit For
							End If
						Next
					End If
				Next
			Case "FinishedReport"
				Dim ScheduleJob As New SchedulerJob
				If JobOpened(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout") Then
					ScheduleJob = GetScheduleJob(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout")
				Else
					ScheduleJob.Open(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\Layout")
					LoadedJobs.Add(ScheduleJob)
				End If
				For Each SchedulerView In ScheduleJob.Views
					If Path.GetFileNameWithoutExtension(SchedulerView.View) = InsightsRow(8) Then
						For Each Execution In SchedulerView.Executions
							If Execution.JobName = InsightsRow(6) Then
								For Each InsightsPane In Settings.SelectedPage.Panes
									If InsightsRow(3) = InsightsPane.Name Then
										Dim ControlToRun As Control = ReturnControl(CurrentPageOnLoad, InsightsRow(3))
										If Not IsNothing(ControlToRun) Then
											SelectedControl = ControlToRun
											InsightsPane.Execution = InsightsRow(6)
											InsightsPane.Schedule = InsightsRow(5)
											InsightsPane.View = InsightsRow(8)
											InsightsPane.ControlType = "FinishedReport"
											If Not LoadDataFromFile Then Exit For
											' FinishedReport assembles the same table set as
											' Visualization but resets no Position before
											' building.
											Dim ViewInfo = CustomView.LoadView(GlobalVars.VDMSettings.InsightsDirectory & InsightsRow(5) & "\" & InsightsRow(8) & "\Layout", False, True, Nothing)
											Dim Ds As DataSet = LoadData(InsightsPane, InsightsPane.Schedule, InsightsPane.View, InsightsPane.Execution)
											Dim TempDs As New DataSet
											If ViewInfo.IsVoV Then
												If ViewInfo.VoVOption = "BuildDataSet" Then
													' Below when true we want to handle the mergecols in the BuilDataSet and set up 1 table not 2 tables(details and summary)
													If ViewInfo.VoVSettings.UnionAll Then
														If Not GlobalVars.RunInfo.VoV.VoVSettings.MergeColumns Then
															TempDs.Tables.Add(Ds.Tables(0).Copy)
														End If
													Else
														For Each DT As DataTable In Ds.Tables
															TempDs.Tables.Add(DT.Copy)
														Next
													End If
												Else
													Dim DT As DataTable = Ds.Tables(0).Copy
													Dim DT1 As DataTable = Ds.Tables(1).Copy
													DT.TableName = "Details"
													DT1.TableName = "Summary"
													TempDs.Tables.Add(DT)
													TempDs.Tables.Add(DT1)
												End If
											Else
												Dim DT As DataTable = Ds.Tables(0).Copy
												Dim DT1 As DataTable = Ds.Tables(1).Copy
												DT.TableName = "Details"
												DT1.TableName = "Summary"
												TempDs.Tables.Add(DT)
												TempDs.Tables.Add(DT1)
											End If
											' Unlike the other builders, CreateFR also receives
											' the pane and the matched execution object itself.
											CreateFR(InsightsPane, True, ViewInfo.FinishedReport, TempDs, ViewInfo, Execution)
											Exit For
										End If
									End If
								Next
								Exit For
							End If
						Next
					End If
				Next
		End Select
	End Sub

End Class
