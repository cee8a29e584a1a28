' Shows a finished report whose layout is stored as text lines in a view. LoadReport writes those
' lines to a temporary file, loads a report from it, binds data through RefreshData, hands the
' report to DocumentViewer1 and then sets up subreports. DoLoadSubReport finds the layout for one
' subreport control the same way and binds the shared finished_reports data set to its fields,
' bands and controls before attaching it. Document generation waits until the form is shown.
' Option Compare Text makes every string comparison here ignore case, including report names,
' subreport names and component names.
Option Compare Text
Imports DevExpress.XtraReports.UI
Imports System.IO
Namespace VDM
Partial Public Class FinishedReportingViewer
	Inherits DevExpress.XtraBars.Ribbon.RibbonForm

	Private components As System.ComponentModel.IContainer

	Friend WithEvents DocumentViewer1 As DevExpress.XtraPrinting.Preview.DocumentViewer

	Dim finished_reports As System.Data.DataSet
	Dim FinishedReportSource As DevExpress.XtraReports.UI.XtraReport
	''' <summary>
	''' Despite its name, this runs on the form's Shown event. It starts document generation only if
	''' LoadReport has created a report source.
	''' </summary>
	Private Sub DocumentViewer1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
		If FinishedReportSource IsNot Nothing Then FinishedReportSource.CreateDocumentAsync()
	End Sub

	''' <summary>
	''' Builds the report for one subreport control. The components parameter hides the form's
	''' components field inside this method.
	''' </summary>
	Private Sub DoLoadSubReport(subreport As XRSubreport, ReportName As String, view As ViewInfo, components As List(Of FinishedReporting.ComponentInfo))


		Dim report As New XtraReport()

		' The first link whose SubReport equals the control's name is used; later matches are
		' ignored.
		Dim Link As New SubReportLink
		For i As Integer = 0 To view.SubReportLinks.Count - 1
			If view.SubReportLinks(i).SubReport = subreport.Name Then
				Link = view.SubReportLinks(i)
				Exit For
			End If
		Next

		' The subreport-name test does not change inside this loop. Every view subreport named by
		' Link.Report is loaded into the same report object in turn. If none matches, the control
		' gets an empty report.
		For i As Integer = 0 To view.SubReports.Count - 1
			If subreport.Name = Link.SubReport And view.SubReports(i).Name = Link.Report Then
				If view.SubReports(i).Report.Count > 0 Then
					' This temporary path is also used by LoadReport. Each use writes, loads and
					' deletes the file before going on.
					Dim output As New StreamWriter(VDMData.AppData & "\" & MachineCode & "\Temp.RSX")
					For w As Integer = 0 To view.SubReports(i).Report.Count - 1
						output.WriteLine(view.SubReports(i).Report(w))
					Next
					output.Close()
					report.LoadLayout(VDMData.AppData & "\" & MachineCode & "\Temp.RSX")

					Kill(VDMData.AppData & "\" & MachineCode & "\Temp.RSX")
				End If
			End If
		Next


		' Calculated fields are pointed at the data set whatever the report name is.
		For i = 0 To report.CalculatedFields.Count - 1
			Dim f As CalculatedField = report.CalculatedFields(i)
			f.DataSource = finished_reports
		Next

		' Only these three names get band and control binding. For any other name the report keeps
		' the data source saved in its layout.
		Select Case ReportName

			Case "Crosstab1_V4.0"
				report.DataSource = finished_reports
				report.DataMember = ReportName

				For y As Integer = 0 To report.Bands.Count - 1
					If TypeOf report.Bands(y) Is DetailReportBand Then
						Dim objBand As DetailReportBand = DirectCast(report.Bands(y), DetailReportBand)
						' A detail band that rejects the data source is skipped without notice.
						Try
							objBand.DataSource = finished_reports
						Catch ex As Exception

						End Try

					End If
					For m As Integer = 0 To report.Bands(y).Controls.Count - 1
						If TypeOf report.Bands(y).Controls(m) Is DevExpress.XtraReports.UI.XRChart Then
							Try
								Dim c As XRChart = report.Bands(y).Controls(m)

								c.DataSource = finished_reports

								For n As Integer = 0 To c.Series.Count - 1
									c.Series(n).DataSource = finished_reports

								Next

							Catch ex As Exception

							End Try
						End If
						If TypeOf report.Bands(y).Controls(m) Is DevExpress.XtraReports.UI.XRPivotGrid Then
							Dim c As XRPivotGrid = report.Bands(y).Controls(m)
							c.DataSource = finished_reports
							c.DataMember = "Crosstab1_V4.0"
						End If
						If TypeOf report.Bands(y).Controls(m) Is DevExpress.XtraReports.UI.XRCrossTab Then
							Dim c As XRCrossTab = report.Bands(y).Controls(m)
							c.DataSource = finished_reports
							c.DataMember = "Crosstab1_V4.0"
						End If

					Next

				Next
			Case "MyReportSQL"
				report.DataSource = finished_reports
				report.DataMember = ReportName

				For y As Integer = 0 To report.Bands.Count - 1
					If TypeOf report.Bands(y) Is DetailReportBand Then
						Dim objBand As DetailReportBand = DirectCast(report.Bands(y), DetailReportBand)
						Try
							objBand.DataSource = finished_reports
						Catch ex As Exception

						End Try

					End If
					For m As Integer = 0 To report.Bands(y).Controls.Count - 1
						If TypeOf report.Bands(y).Controls(m) Is DevExpress.XtraReports.UI.XRChart Then
							Try
								Dim c As XRChart = report.Bands(y).Controls(m)

								c.DataSource = finished_reports

								For n As Integer = 0 To c.Series.Count - 1
									c.Series(n).DataSource = finished_reports

								Next

							Catch ex As Exception

							End Try
						End If
						If TypeOf report.Bands(y).Controls(m) Is DevExpress.XtraReports.UI.XRPivotGrid Then
							Dim c As XRPivotGrid = report.Bands(y).Controls(m)
							c.DataSource = finished_reports
							c.DataMember = "MyReportSQL"
						End If
						If TypeOf report.Bands(y).Controls(m) Is DevExpress.XtraReports.UI.XRCrossTab Then
							Dim c As XRCrossTab = report.Bands(y).Controls(m)
							c.DataSource = finished_reports
							c.DataMember = "MyReportSQL"
						End If

					Next

				Next
			' The report itself is left unbound. Charts, pivot grids and cross tabs are searched
			' only one level down, inside the band's controls, not directly on the band.
			Case "Finished_report.rep"
				report.DataSource = Nothing

				For y As Integer = 0 To report.Bands.Count - 1
					If TypeOf report.Bands(y) Is DetailReportBand Then
						Dim objBand As DetailReportBand = DirectCast(report.Bands(y), DetailReportBand)
						Try
							objBand.DataSource = finished_reports
						Catch ex As Exception

						End Try

					End If


					For m As Integer = 0 To report.Bands(y).Controls.Count - 1

						For o As Integer = 0 To report.Bands(y).Controls(m).Controls.Count - 1
							If TypeOf report.Bands(y).Controls(m).Controls(o) Is DevExpress.XtraReports.UI.XRChart Then
								Try
									Dim c As XRChart = report.Bands(y).Controls(m).Controls(o)

									c.DataSource = finished_reports

									For n As Integer = 0 To c.Series.Count - 1
										c.Series(n).DataSource = finished_reports

									Next
								Catch ex As Exception

								End Try
							End If
							If TypeOf report.Bands(y).Controls(m).Controls(o) Is DevExpress.XtraReports.UI.XRPivotGrid Then
								Dim c As XRPivotGrid = report.Bands(y).Controls(m).Controls(o)
								c.DataSource = finished_reports
								' The pivot grid's table comes from the component list, matched by
								' the control's name. Cross tabs below keep the data member from
								' their layout.
								c.DataMember = GetTableName(components, "Report tables", c.Name)
							End If
							If TypeOf report.Bands(y).Controls(m).Controls(o) Is DevExpress.XtraReports.UI.XRCrossTab Then
								Dim c As XRCrossTab = report.Bands(y).Controls(m).Controls(o)
								c.DataSource = finished_reports

							End If
						Next

					Next

				Next

		End Select

		subreport.ReportSource = report


	End Sub

	''' <summary>
	''' Returns the Member of the first component whose Name matches. For example, a component named
	''' "pivot1" with Member "Sales" gives "Sales" for "PIVOT1". With no match it returns an empty
	''' string. The type argument is not read.
	''' </summary>
	Private Function GetTableName(ComponentInfo As List(Of FinishedReporting.ComponentInfo), type As String, ComponentName As String)
		Dim m As String = ""
		For i As Integer = 0 To ComponentInfo.Count - 1
			If ComponentInfo(i).Name = ComponentName Then
				Return ComponentInfo(i).Member
			End If
		Next
		Return m
	End Function
	Private Sub LoadReport()

		Dim p As ViewInfo
		p = Directory.ReturnView()


		' With no stored lines, FinishedReportSource stays Nothing and the Shown handler does
		' nothing.
		If p.FinishedReport.Count > 0 Then
			Dim output As New StreamWriter(VDMData.AppData & "\" & MachineCode & "\Temp.RSX")
			For w As Integer = 0 To p.FinishedReport.Count - 1
				output.WriteLine(p.FinishedReport(w))
			Next
			output.Close()

			FinishedReportSource = XtraReport.FromFile(VDMData.AppData & "\" & MachineCode & "\Temp.RSX", True)

			' The layout is already in memory, so the temporary file can be deleted.
			Kill(VDMData.AppData & "\" & MachineCode & "\Temp.RSX")
			RefreshData(FinishedReportSource)
			DocumentViewer1.DocumentSource = FinishedReportSource
			' Subreport setup errors are swallowed so the main report still displays.
			Try
				SetupSubReports(FinishedReportSource)
			Catch ex As Exception

			End Try
		End If
	End Sub
End Class
End Namespace
