' Builds and data-binds the report shown inside an XRSubreport control. SetSR finds the
' SubReportLink whose SubReport matches the control's name, loads the layout of the linked
' subreport, points its report, detail bands, charts, pivot grids and cross tabs at the shared
' SubReportDataset, copies parameter values across, and then assigns the result as the control's
' ReportSource. SubReportDataset must be filled before SetSR runs. Option Compare Text makes every
' string "=" and Select Case test here case-insensitive.
Option Compare Text
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.Design
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraPrinting
Imports System.ComponentModel
Imports FinishedReporting.DevComponents

Partial Public Class FinishedReportingViewer
	Inherits DevExpress.XtraBars.Ribbon.RibbonForm

	''' <summary>
	''' Dataset that every binding in SetSR points at; its tables are chosen through DataMember
	''' names such as "Details" and "Summary".
	''' </summary>
	Private SubReportDataset As System.Data.DataSet

	Private Sub SetSR(Report As XRSubreport, type As String, CurrentReport As ViewInfo, components As List(Of FinishedReporting.ComponentInfo))

		Dim SubRpt As New XtraReport
		Dim LinkTo As New SubReportLink

		' The first link whose SubReport equals the control name wins. With no match, LinkTo stays
		' a fresh SubReportLink.
		For i = 0 To CurrentReport.SubReportLinks.Count - 1
			If CurrentReport.SubReportLinks(i).SubReport = Report.Name Then
				LinkTo = CurrentReport.SubReportLinks(i)
				Exit For
			End If
		Next

		' There is no Exit For, so if several layouts share the linked name, the last one loaded
		' wins. If none matches, or its Report data is empty, SubRpt stays a blank XtraReport.
		For i = 0 To CurrentReport.SubReports.Count - 1
			If Report.Name = LinkTo.SubReport And CurrentReport.SubReports(i).Name = LinkTo.Report Then
				If CurrentReport.SubReports(i).Report.Count > 0 Then
					SubRpt = ReportLayoutLoader.LoadReportXtraReport(CurrentReport.SubReports(i).Report)
				End If
			End If
		Next

		For i = 0 To SubRpt.CalculatedFields.Count - 1
			SubRpt.CalculatedFields(i).DataSource = SubReportDataset
		Next

		' The type string selects the binding scheme. Any value other than the three cases leaves
		' SubRpt unbound, but it is still assigned below.
		Select Case type
			Case "Details"
				SubRpt.DataSource = SubReportDataset
				' The type name doubles as the dataset table name, so "Details" binds the report
				' to the Details table.
				SubRpt.DataMember = type

				For i = 0 To SubRpt.Bands.Count - 1
					If TypeOf SubRpt.Bands(i) Is DetailReportBand Then
						Dim Detail As DetailReportBand = SubRpt.Bands(i)
						Try
							Detail.DataSource = SubReportDataset
						Catch ex As Exception

						End Try
					End If
					' Only controls placed directly on a band are checked here; nested controls
					' are not reached.
					For x = 0 To SubRpt.Bands(i).Controls.Count - 1
						If TypeOf SubRpt.Bands(i).Controls(x) Is XRChart Then
							Try
								Dim chart As XRChart = SubRpt.Bands(i).Controls(x)

								chart.DataSource = SubReportDataset
								For j = 0 To chart.Series.Count - 1
									chart.Series(j).DataSource = SubReportDataset
								Next
							Catch ex As Exception

							End Try
						End If
						If TypeOf SubRpt.Bands(i).Controls(x) Is XRPivotGrid Then
							Dim Pivot As XRPivotGrid = SubRpt.Bands(i).Controls(x)
							Pivot.DataSource = SubReportDataset
							Pivot.DataMember = "Details"
						End If
						If TypeOf SubRpt.Bands(i).Controls(x) Is DevExpress.XtraReports.UI.XRCrossTab Then
							Dim ctgrid As DevExpress.XtraReports.UI.XRCrossTab = SubRpt.Bands(i).Controls(x)

							ctgrid.DataSource = SubReportDataset
							ctgrid.DataMember = "Details"
						End If

					Next
				Next
			Case "Summary"
				SubRpt.DataSource = SubReportDataset
				SubRpt.DataMember = type

				For i = 0 To SubRpt.Bands.Count - 1
					If TypeOf SubRpt.Bands(i) Is DetailReportBand Then
						Dim Detail As DetailReportBand = SubRpt.Bands(i)
						Try
							Detail.DataSource = SubReportDataset
						Catch ex As Exception

						End Try
					End If
					' The same scheme as Details, with the Summary table used for the report,
					' pivot grids and cross tabs.
					For x = 0 To SubRpt.Bands(i).Controls.Count - 1
						If TypeOf SubRpt.Bands(i).Controls(x) Is XRChart Then
							Try
								Dim chart As XRChart = SubRpt.Bands(i).Controls(x)

								chart.DataSource = SubReportDataset
								For j = 0 To chart.Series.Count - 1
									chart.Series(j).DataSource = SubReportDataset
								Next
							Catch ex As Exception

							End Try
						End If
						If TypeOf SubRpt.Bands(i).Controls(x) Is XRPivotGrid Then
							Dim Pivot As XRPivotGrid = SubRpt.Bands(i).Controls(x)
							Pivot.DataSource = SubReportDataset
							Pivot.DataMember = "Summary"
						End If
						If TypeOf SubRpt.Bands(i).Controls(x) Is DevExpress.XtraReports.UI.XRCrossTab Then
							Dim ctgrid As DevExpress.XtraReports.UI.XRCrossTab = SubRpt.Bands(i).Controls(x)

							ctgrid.DataSource = SubReportDataset

							ctgrid.DataMember = "Summary"
						End If
					Next
				Next
			Case "Multi"
				' In Multi layouts the report itself has no data source; each nested control is
				' bound on its own instead.
				SubRpt.DataSource = Nothing

				For i = 0 To SubRpt.Bands.Count - 1
					If TypeOf SubRpt.Bands(i) Is DetailReportBand Then
						Dim Detail As DetailReportBand = SubRpt.Bands(i)
						Try
							Detail.DataSource = SubReportDataset
						Catch ex As Exception

						End Try
					End If

					For y = 0 To SubRpt.Bands(i).Controls.Count - 1
						' Multi looks one level deeper, at the children of each band control, such
						' as controls inside a panel.
						For z = 0 To SubRpt.Bands(i).Controls(y).Controls.Count - 1
							If TypeOf SubRpt.Bands(i).Controls(y).Controls(z) Is XRChart Then
								Try
									Dim chart As XRChart = SubRpt.Bands(i).Controls(y).Controls(z)

									chart.DataSource = SubReportDataset
									For j = 0 To chart.Series.Count - 1
										chart.Series(j).DataSource = SubReportDataset
									Next
								Catch ex As Exception

								End Try
							End If
							If TypeOf SubRpt.Bands(i).Controls(y).Controls(z) Is XRPivotGrid Then
								Dim Pivot As XRPivotGrid = SubRpt.Bands(i).Controls(y).Controls(z)
								Pivot.DataSource = SubReportDataset
								' Each pivot grid's table is looked up by its name in the
								' component list, rather than being fixed.
								Pivot.DataMember = GetDataMember(components, "Pivot", Pivot.Name)
							End If
							If TypeOf SubRpt.Bands(i).Controls(y).Controls(z) Is XRCrossTab Then
								Dim ctgrid As XRCrossTab = SubRpt.Bands(i).Controls(y).Controls(z)

								' Cross tabs get the dataset but no DataMember here.
								ctgrid.DataSource = SubReportDataset
							End If
						Next
					Next

				Next
		End Select

		' Parameters are copied before the report is handed to the control, so it renders with
		' current values.
		UpdateParameterValues(CurrentReport, SubRpt)

		Report.ReportSource = SubRpt



	End Sub


End Class
