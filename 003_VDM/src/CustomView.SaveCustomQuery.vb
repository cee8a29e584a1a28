' Writes the current view to the file named by GlobalVars.CQVFileName as one header of
' "!!Tag!!value" lines, followed by a series of blocks each framed by "!!StartX!!" and "!!EndX!!"
' marker lines. The blocks hold grid layouts, chart, pivot, tree list XML, the report-tables
' dataset, notes, command tables, finished reports, dashboards and, optionally, result data.
' Values come partly from the ViewInfo argument and partly from controls on VDMMain,
' FinishedReporting and Visualize, so those forms must reflect the view being saved. The file is
' built by alternating a StreamWriter for text with a FileStream in Append mode for control
' output, and each one is closed before the next is opened. Option Compare Text makes the "="
' string comparisons below case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports System.Windows.Forms.DataVisualization.Charting
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports System.ComponentModel
Imports DevExpress.XtraEditors
Imports System.Reflection
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Card
Imports CoreWCF.Channels
Imports DevExpress.Web.Internal
Imports DevExpress.Spreadsheet.Export.Xls
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Threading.Thread
Imports VDM.Common
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraReports.UserDesigner

Partial Module CustomView

	''' <summary>
	''' Saves Report to GlobalVars.CQVFileName, replacing any existing file. Any failure is logged
	''' and shown in a message box, unless throwOnError is True, in which case the exception
	''' propagates to the caller and no message is shown. The global flags SaveFinishedReport and
	''' SaveVisualizeData are consumed and reset along the way.
	''' </summary>
	Public Sub SaveCustomQuery(Report As ViewInfo, Optional throwOnError As Boolean = False)
		' Both are declared outside the Try so that Finally can dispose whichever one an exception
		' left open partway through the file.
		Dim sw As StreamWriter = Nothing
		Dim fs As FileStream = Nothing
		Try
			' Runs before the file is opened at the StreamWriter below, so an exception here
			' reaches the outer Catch without creating or truncating the file.
			ValidateNativeParameterSerialization(Report)

			Try
				' Table locations are refreshed only when the view being saved is the one
				' currently loaded in RunInfo. Any error is swallowed so the save continues with
				' the locations as they are.
				If GlobalVars.RunInfo IsNot Nothing AndAlso GlobalVars.RunInfo.View Is Report Then
					VDMMain.UpdateTableLocations(False, True)
				End If
			Catch
			End Try

			NormalizeFinishedReportSerialization(Report)

			If Not Directory.Exists(GlobalVars.VDMSettings.DefaultViewDirectory) Then
				Directory.CreateDirectory(GlobalVars.VDMSettings.DefaultViewDirectory)
			End If

			' Opening without the append argument creates or truncates the file, so each save
			' starts clean. Every later writer and FileStream appends to it.
			sw = New StreamWriter(GlobalVars.CQVFileName)
			Dim i As Integer = 0
			Dim tempExpression As VDMExpression

			If Report.SourceTables.Count > 0 Then
				' If the last source table contains VDMMASTERDESK (case-insensitive), the list is
				' reversed in place on Report, so {"A","VDMMASTERDESK.X"} becomes
				' {"VDMMASTERDESK.X","A"}. The MasterDesk list block further down only looks at
				' SourceTables(0), so it relies on this reordering.
				If InStr(Report.SourceTables(Report.SourceTables.Count - 1), "VDMMASTERDESK", Microsoft.VisualBasic.CompareMethod.Text) Then
					Report.SourceTables.Reverse()
				End If
			End If

			' Each header entry is a tag followed by its value and CRLF. Booleans concatenated
			' here come out as "True" or "False".
			sw.Write("!!Version!!" & GlobalVars.AppVersion().ToString() & vbCrLf)
			For i = 0 To Report.SourceTables.Count - 1
				sw.Write("!!SourceTables!!" & Report.SourceTables(i) & vbCrLf)
			Next

			sw.Write("!!TableCount!!" & Report.TableCount & vbCrLf)
			sw.Write("!!EmbedExpressions!!" & Report.EmbedExpressions & vbCrLf)
			sw.Write("!!EmbedCommandTables!!" & Report.EmbededCommandTables & vbCrLf)
			sw.Write("!!RedactQuery!!" & Report.RedactQuery & vbCrLf)
			sw.Write("!!MultiQuerySplitter!!" & Report.MultiQuerySplitter & vbCrLf)
			sw.Write("!!MultiQueryNameSplitter!!" & Report.MultiQueryNameSplitter & vbCrLf)

			'embed user defined expressions/labels
			If Report.EmbedExpressions Then
				' Stored expressions are written as name, detail, summary, expression and data
				' type separated by "!!", with a trailing "!!".
				If Report.EmbededExpressions.Count > 0 Then
					For i = 0 To Report.EmbededExpressions.Count - 1
						' saved expression
						tempExpression = Report.EmbededExpressions(i)
						sw.Write("!!Expression!!" & tempExpression.Name & "!!" & tempExpression.DetailExpression & "!!" & tempExpression.SummaryExpression & "!!" & tempExpression.Expression & "!!" & tempExpression.DataType & "!!" & vbCrLf)
					Next
				Else
					' When no expressions are stored, each list field containing "@VDMEX." is
					' looked up in the formulas directory under the selected connection's database
					' folder. For example, "@VDMEX.Margin" reads "Margin.vdmex" there. Its first
					' line is appended directly after the name with no separator added, and a file
					' with no lines makes lines(0) throw into the outer Catch.
					For i = 0 To VDMMain.lstReportFields.Items.Count - 1
						If VDMMain.lstReportFields.Items.Item(i).ToString.ToUpper.Contains("@VDMEX.") Then
							Dim lines As String() = File.ReadAllLines(GlobalVars.VDMSettings.DefaultFormulasDirectory & AppConnections.ReturnDatabase(AppConnections.SelectedConnection) & "\" & VDMMain.lstReportFields.Items.Item(i).ToString.Replace("@VDMEX.", "") & ".vdmex")
							sw.Write("!!Expression!!" & VDMMain.lstReportFields.Items.Item(i).ToString.Replace("@VDMEX.", "") & lines(0) & vbCrLf)
						End If
					Next
				End If
			End If

			' The number of distinct connections decides the field export form. More than one
			' connection, or exactly one whose name is "Database Files", uses Export(True). No
			' connections, or one other connection, uses Export(). For example, {"Sales","HR"}
			' gives Export(True). MDS linked fields use Export(True) in every branch.
			Dim connlist As List(Of String) = RetrieveReportConnections(Report)
			If connlist.Count > 1 Then
				For Each field In Report.ReportFields
					sw.Write("!!ReportField!!" & field.Export(True) & vbCrLf)
				Next

				For Each MDSField In Report.MDSLinkedFields
					sw.Write("!!MDSLinkedField!!" & MDSField.Export(True) & vbCrLf)
				Next
			ElseIf connlist.Count = 0 Then
				For Each field In Report.ReportFields
					sw.Write("!!ReportField!!" & field.Export & vbCrLf)
				Next

				For Each MDSField In Report.MDSLinkedFields
					sw.Write("!!MDSLinkedField!!" & MDSField.Export(True) & vbCrLf)
				Next
			Else
				If connlist(0) = "Database Files" Then
					For Each field In Report.ReportFields
						sw.Write("!!ReportField!!" & field.Export(True) & vbCrLf)
					Next

					For Each MDSField In Report.MDSLinkedFields
						sw.Write("!!MDSLinkedField!!" & MDSField.Export(True) & vbCrLf)
					Next
				Else
					For Each field In Report.ReportFields
						sw.Write("!!ReportField!!" & field.Export & vbCrLf)
					Next

					For Each MDSField In Report.MDSLinkedFields
						sw.Write("!!MDSLinkedField!!" & MDSField.Export(True) & vbCrLf)
					Next
				End If
			End If

			' The filter texts replace CRLF with "<br/>" so each value stays on a single tag line.
			' Each line is omitted entirely when its box is empty.
			sw.Write("!!AdvancedFilteringOption!!" & Report.AdvancedFilteringOption & vbCrLf)
			If VDMMain.txtFilterStatement.Text <> "" Then
				sw.Write("!!AdvancedFiltering!!" & VDMMain.txtFilterStatement.Text.Replace(vbCrLf, "<br/>") & vbCrLf)
			End If
			If VDMMain.txtDataSetFilter.Text <> "" Then
				sw.Write("!!AdvancedFilteringPost!!" & VDMMain.txtDataSetFilter.Text.Replace(vbCrLf, "<br/>") & vbCrLf)
			End If
			' With more than one connection, each ReportTable record gets an extra Connection
			' field between Width and CommandTable, giving 11 "!!"-separated fields instead of 10.
			' Every field after Width therefore shifts one position. CommandText is normalized and
			' its line breaks are encoded as "<br/>".
			If connlist.Count > 1 Then
				For i = 0 To Report.ReportTables.Count - 1
					sw.Write("!!ReportTable!!" & Report.ReportTables(i).TableName & "!!" & Report.ReportTables(i).TableAlias & "!!" & Report.ReportTables(i).TablePrefix & "!!" & Report.ReportTables(i).Top & "!!" & Report.ReportTables(i).Left & "!!" & Report.ReportTables(i).Height & "!!" & Report.ReportTables(i).Width & "!!" & Report.ReportTables(i).Connection & "!!" & Report.ReportTables(i).CommandTable & "!!" & AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(Report.ReportTables(i).CommandText).Replace(vbCrLf, "<br/>") & "!!" & Report.ReportTables(i).ReplaceFieldNames & vbCrLf)
				Next
			Else
				For i = 0 To Report.ReportTables.Count - 1
					sw.Write("!!ReportTable!!" & Report.ReportTables(i).TableName & "!!" & Report.ReportTables(i).TableAlias & "!!" & Report.ReportTables(i).TablePrefix & "!!" & Report.ReportTables(i).Top & "!!" & Report.ReportTables(i).Left & "!!" & Report.ReportTables(i).Height & "!!" & Report.ReportTables(i).Width & "!!" & Report.ReportTables(i).CommandTable & "!!" & AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(Report.ReportTables(i).CommandText).Replace(vbCrLf, "<br/>") & "!!" & Report.ReportTables(i).ReplaceFieldNames & vbCrLf)
				Next
			End If
			' One TableLink line is written per link of every VDM source table, with six fields:
			' source table, source field, destination table, destination field, type and operand.
			For i = 0 To Report.VDMSourceTables.Count - 1
				For d = 0 To Report.VDMSourceTables(i).Links.Count - 1
					sw.Write("!!TableLink!!" & Report.VDMSourceTables(i).Links(d).SourceTable & "!!" & Report.VDMSourceTables(i).Links(d).SourceField & "!!" & Report.VDMSourceTables(i).Links(d).DestinationTable & "!!" & Report.VDMSourceTables(i).Links(d).DestinationField & "!!" & Report.VDMSourceTables(i).Links(d).Type & "!!" & Report.VDMSourceTables(i).Links(d).Operand & vbCrLf)
				Next
			Next

			' When at least one connection is in use, each link is merged into the selected
			' connection's HistoricalLinks. A failure on one link is ignored so the remaining
			' links and the save still go ahead.
			If connlist.Count > 0 Then
				For i = 0 To Report.VDMSourceTables.Count - 1
					For d = 0 To Report.VDMSourceTables(i).Links.Count - 1
						Try
							GlobalVars.AddOrReplaceHistoricalLink(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).HistoricalLinks, Report.VDMSourceTables(i).Links(d))
						Catch ex As Exception
						End Try
					Next
				Next
			End If

			For i = 0 To Report.HiddenColumns.Count - 1
				sw.Write("!!HideColumn!!" & Report.HiddenColumns(i).ToString & vbCrLf)
			Next

			For i = 0 To Report.HiddenSummaryColumns.Count - 1
				sw.Write("!!HideSummaryColumn!!" & Report.HiddenSummaryColumns(i).ToString & vbCrLf)
			Next

			For i = 0 To Report.FormattingViewSpecific.Count - 1
				sw.Write("!!FormattingViewSpecific" & Report.FormattingViewSpecific(i).ToString & vbCrLf)
			Next

			' ManageMedOption is written only when a selected connection exists and its product
			' equals "ManageMed" (case-insensitive).
			If GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection) IsNot Nothing Then
				If GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).DConnection.SelectedProduct = "ManageMed" Then
					sw.Write("!!ManageMedOption!!" & Report.ManageMedOption & vbCrLf)
				End If
			End If

			' Each settings object writes its own lines to the same open writer under the name
			' given, so these three calls must run while sw is still open.
			Report.FRViewerBridgitSettings.WriteLine(sw, "FRViewerBridgitSettings")
			Report.FRDesignerBridgitSettings.WriteLine(sw, "FRDesignerBridgitSettings")
			Report.VizViewerBridgitSettings.WriteLine(sw, "VizViewerBridgitSettings")

			' FromStatement is always written empty and ChartAdvanced is always "True". The
			' following lines mix Report properties with checkbox and text box values read from
			' VDMMain.
			sw.Write("!!FromStatement!!" & vbCrLf)
			sw.Write("!!HavingStatement!!" & VDMMain.txtHaving.Text & vbCrLf)
			sw.Write("!!CSGrouping!!" & VDMMain.chkClientSideGrouping.Checked & vbCrLf)
			sw.Write("!!CSSorting!!" & VDMMain.chkClientSideSorting.Checked & vbCrLf)
			sw.Write("!!ReplaceNumericNulls!!" & VDMMain.chkReplaceNumericNulls.Checked & vbCrLf)
			sw.Write("!!ChartAdvanced!!" & "True" & vbCrLf)
			sw.Write("!!ExportTitleLocation!!" & VDMMain.txtExportTitleLocation.Text & vbCrLf)
			sw.Write("!!ExportFirstRow!!" & VDMMain.txtExportFirstRow.Text & vbCrLf)
			sw.Write("!!ExportAlternateRowColor!!" & VDMMain.chkAlternateRowColor.Checked & vbCrLf)
			sw.Write("!!DateGroupingOptions!!" & Report.DateGroupingOptions & vbCrLf)
			sw.Write("!!DateGroupingIndex!!" & Report.DateGroupingIndex & vbCrLf)
			sw.Write("!!SummaryOnlyView!!" & Report.SummaryOnlyView & vbCrLf)
			sw.Write("!!SelectDistinct!!" & VDMMain.chkSelectDistinct.Checked.ToString & vbCrLf)
			' The advanced-details SQL is normalized and its CRLFs are encoded as "<br/>", just
			' like the command texts above.
			sw.Write("!!AdvancedDetails!!" & AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(VDMMain.txtSQLAdvancedDetails.Text).Replace(vbCrLf, "<br/>") & vbCrLf)
			sw.Write("!!UseAdvancedQuery!!" & Report.UseAdvancedQuery & vbCrLf)
			sw.Write("!!AutoDetectACEDataTypes!!" & Report.AutoDetectAceDataTypes & vbCrLf)
			sw.Write("!!INORDER!!" & Report.INORDER & vbCrLf)
			' Map settings come from the shared VDMMapProperty rather than from Report.
			sw.Write("!!CityLocation!!" & VDMMapProperty.CityLocation & vbCrLf)
			sw.Write("!!StateLocation!!" & VDMMapProperty.StateLocation & vbCrLf)
			sw.Write("!!ShowDetail!!" & VDMMapProperty.ShowDetail & vbCrLf)
			sw.Write("!!MapType!!" & VDMMapProperty.MapType & vbCrLf)
			sw.Write("!!MapState!!" & VDMMapProperty.State & vbCrLf)
			sw.Write("!!Value!!" & VDMMapProperty.Value & vbCrLf)
			sw.Write("!!FinishedReportDataTable!!" & Report.FinishedReportDatatable & vbCrLf)
			sw.Write("!!SummaryPivotTable!!" & Report.SummaryPivotTable & vbCrLf)
			sw.Write("!!ExpandableGroups!!" & VDMMain.chkExpandableExcelGroups.Checked & vbCrLf)
			sw.Write("!!VisualizeAutoRefresh!!" & Report.VisualizeAutoRefresh & vbCrLf)
			sw.Write("!!VisualizeInterval!!" & Report.VisualizeInterval & vbCrLf)
			sw.Write("!!VisualizeSlideShow!!" & Report.VisualizeSlideShow & vbCrLf)
			sw.Write("!!VisualizeSlideShowInterval!!" & Report.VisualizeSlideShowInterval & vbCrLf)
			sw.Write("!!RestoreBetweenSlides!!" & Report.RestoreBetweenSlides & vbCrLf)
			sw.Write("!!NativeSQL!!" & Report.NativeSQL & vbCrLf)
			sw.Write("!!UseTableAlias!!" & Report.UseAliasInQuery & vbCrLf)
			sw.Write("!!DefaultControl!!" & Report.DefaultControl & vbCrLf)
			sw.Write("!!VoVSummaryType!!" & Report.VoVSummaryType & vbCrLf)
			sw.Write("!!VoVConnection!!" & Report.VoVViewSettings.Connection & vbCrLf)
			sw.Write("!!VoVType!!" & Report.VoVViewSettings.Type & vbCrLf)
			sw.Write("!!VoVViewPath!!" & Report.VoVViewSettings.ViewPath & vbCrLf)
			sw.Write("!!VoVViewName!!" & Report.VoVViewSettings.ViewName & vbCrLf)
			sw.Write("!!VoVUnionAll!!" & Report.VoVSettings.UnionAll & vbCrLf)
			sw.Write("!!MDXCube!!" & Report.MDXCube & vbCrLf)
			sw.Write("!!NullValueText!!" & Report.NullValueText & vbCrLf)
			sw.Write("!!TransposeDetail!!" & Report.TransposeDetail & vbCrLf)
			sw.Write("!!TransposeSummary!!" & Report.TransposeSummary & vbCrLf)

			If Report.SourceTables.Count > 0 Then
				' For a MasterDesk view, each filter node whose third column holds "&VDMList&" and
				' whose first column is exactly VDMMASTERDESK.MasterDeskList names a list file
				' once the marker is removed. That file's lines are joined with "/br" after every
				' line, including the last, so lines "A","B" become "A/brB/br". The marker here is
				' "/br", not the "<br/>" used elsewhere.
				If Report.SourceTables(0).ToString.Contains("VDMMASTERDESK") Then
					For Each node As TreeListNode In VDMMain.TLFilter.Nodes
						If node.GetValue(2).ToString.Contains("&VDMList&") AndAlso node.GetValue(0).ToString = "VDMMASTERDESK.MasterDeskList" Then
							Dim MasterDeskList As String() = File.ReadAllLines(node.GetValue(2).ToString.Replace("&VDMList&", ""))
							Dim List As String = ""
							For Each Line In MasterDeskList
								List &= Line & "/br"
							Next

							sw.Write("!!MASTERDESKLIST!!" & List & vbCrLf)
						End If
					Next
				End If
			End If

			If Report.Measures.Count > 0 Then
				For Each measure In Report.Measures
					sw.Write("!!MDXMeasure!!" & measure.Name & "!!" & measure.Datatype & vbCrLf)
				Next
			End If

			' Null entries in Parameters are skipped. The value list becomes "value||description"
			' pairs joined by commas with no trailing comma; for example, (1,"One"),(2,"Two")
			' gives "1||One,2||Two".
			For i = 0 To Report.Parameters.Count - 1
				Dim past As ViewParameter = Report.Parameters(i)
				Dim tempstring1 As String = ""
				If Not past Is Nothing Then
					For v = 0 To past.ValueList.Count - 1
						If v = past.ValueList.Count - 1 Then
							tempstring1 = tempstring1 & past.ValueList(v).Value & "||" & past.ValueList(v).Description
						Else
							tempstring1 = tempstring1 & past.ValueList(v).Value & "||" & past.ValueList(v).Description & ","
						End If
					Next
					' Free-text and SQL fields go through EncodeText so their content cannot break
					' the "!!" field split. DefaultValue is SQL-normalized only when
					' DynamicDefaultValue is True. Field order defines the record layout, so new
					' fields belong at the end.
					sw.Write("!!Parameter!!" & past.Name & "!!" & past.Type & "!!" & past.Dynamic & "!!" & NativeViewParameterRecords.EncodeText(If(past.DynamicDefaultValue, AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(past.DefaultValue), past.DefaultValue)) & "!!" & tempstring1 & "!!" & NativeViewParameterRecords.EncodeText(AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(past.DynamicQuery)) & "!!" & past.DataType & "!!" & past.ObjectIdentifier & "!!" & past.Description & "!!" & past.PromptPage & "!!" & past.Order & "!!" & past.Enabled & "!!" & past.VariableFilter & "!!" & past.AllowSuppressSQL & "!!" & past.SQLStatement & "!!" & past.SuppressValue & "!!" & past.Required & "!!" & past.EnabledByParameter & "!!" & past.ParameterValue & "!!" & past.DialogType & "!!" & past.DateTimePickerType & "!!" & past.DateFormat & "!!" & past.TimeFormat & "!!" & past.DefaultQueryValue & "!!" & past.ResetOnSearch & "!!" & past.DynamicDefaultValue & "!!" & NativeViewParameterRecords.EncodeText(past.EnabledByExpression) & "!!" & past.RestrictList & "!!" & past.QueryOverride_Enabled & "!!" & past.QueryOverride_Dynamic & "!!" & NativeViewParameterRecords.EncodeText(past.QueryOverride_Value) & "!!" & NativeViewParameterRecords.EncodeText(past.QueryOverride_ParameterOverride) & "!!" & NativeViewParameterRecords.EncodeText(past.QueryOverride_ParameterOverrideValue) & "!!" & past.UseQueryDefaultValueForScheduling & vbCrLf)
				End If
			Next

			' Current parameter values are written only when the view is saved with data, one
			' name/value line per non-null parameter.
			If GlobalVars.SaveViewWithData Then
				For i = 0 To Report.Parameters.Count - 1
					Dim past As ViewParameter = Report.Parameters(i)
					If Not past Is Nothing Then
						sw.Write("!!ParameterValue!!" & past.Name & "!!" & past.Value & vbCrLf)
					End If
				Next
			End If

			For i = 0 To Report.VariableFilters.Count - 1
				sw.Write("!!VariableFilter!!" & Report.VariableFilters(i).Name & "!!" & NativeViewParameterRecords.EncodeText(Report.VariableFilters(i).Statement) & vbCrLf)
			Next

			sw.Write("!!NumberOfParameterPages!!" & Report.NumberOfParameterPages & vbCrLf)

			For i = 0 To Report.SubReportLinks.Count - 1
				' Sub-report links use a single "|" between the two names, unlike the "!!" used in
				' other records.
				sw.Write("!!SubReportLink!!" & Report.SubReportLinks(i).SubReport & "|" & Report.SubReportLinks(i).Report & vbCrLf)
			Next

			sw.Write("!!DataWarehouseDetails!!" & Report.DataWarehouseDetails & vbCrLf)
			sw.Write("!!DataWarehouseDetailsAppend!!" & Report.DataWarehouseDetailsAppend & vbCrLf)
			sw.Write("!!DataWarehouseDetailsConnection!!" & Report.DataWarehouseDetailsConnection & vbCrLf)
			sw.Write("!!DataWarehouseDetailsTable!!" & Report.DataWarehouseDetailsTable & vbCrLf)
			sw.Write("!!DataWarehouseSummary!!" & Report.DataWarehouseSummary & vbCrLf)
			sw.Write("!!DataWarehouseSummaryAppend!!" & Report.DataWarehouseSummaryAppend & vbCrLf)
			sw.Write("!!DataWarehouseSummaryConnection!!" & Report.DataWarehouseSummaryConnection & vbCrLf)
			sw.Write("!!DataWarehouseSummaryTable!!" & Report.DataWarehouseSummaryTable & vbCrLf)

			' The marker is written and the writer closed before the FileStream opens. Closing
			' flushes the buffered text, so the layout lands after the marker, and only one handle
			' is ever open on the file at a time.
			sw.Write("!!StartDVGDetails!!" & vbCrLf)
			sw.Close()

			fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
			Dim i2 As Integer

			' Only the view named GridView1 (case-insensitive) goes into the main details block.
			' Every view, including GridView1, is then written again in its own Alternate block
			' below.
			If VDMMain.dvgReportResults.ViewCollection.Count > 0 Then
				For i2 = 0 To VDMMain.dvgReportResults.ViewCollection.Count - 1
					If VDMMain.dvgReportResults.ViewCollection(i2).Name = "GridView1" Then 'detail grid flows over to custom view
						VDMMain.dvgReportResults.ViewCollection(i2).SaveLayoutToStream(fs, DevExpress.Utils.OptionsLayoutBase.FullLayout)
					End If
				Next
			End If
			fs.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			' The leading CRLF puts the End marker on its own line whatever the layout stream
			' ended with.
			sw.Write(vbCrLf & "!!EndDVGDetails!!" & vbCrLf)
			sw.Close()
			Dim i3 As Integer

			' Each detail view gets a separate Start/End Alternate pair. The writer and stream are
			' reopened for every view, so the markers and layouts stay in order.
			For i3 = 0 To VDMMain.dvgReportResults.ViewCollection.Count - 1
				sw = New StreamWriter(GlobalVars.CQVFileName, True)
				sw.Write("!!StartDVGDetailsAlternate!!" & vbCrLf)
				sw.Close()
				fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
				VDMMain.dvgReportResults.ViewCollection(i3).SaveLayoutToStream(fs, DevExpress.Utils.OptionsLayoutBase.FullLayout)
				fs.Close()
				sw = New StreamWriter(GlobalVars.CQVFileName, True)
				sw.Write(vbCrLf & "!!EndDVGDetailsAlternate!!" & vbCrLf)
				sw.Close()
			Next
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write("!!StartDVGSummary!!" & vbCrLf)
			sw.Close()
			fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
			' Mirrors the details block: only GridView2 goes into the main summary block, and
			' every summary view follows in Alternate blocks.
			If VDMMain.dvgSummary.ViewCollection.Count > 0 Then
				For i2 = 0 To VDMMain.dvgSummary.ViewCollection.Count - 1
					If VDMMain.dvgSummary.ViewCollection(i2).Name = "GridView2" Then 'summary grid flows over to custom view
						VDMMain.dvgSummary.ViewCollection(i2).SaveLayoutToStream(fs, DevExpress.Utils.OptionsLayoutBase.FullLayout)
					End If
				Next
			End If
			fs.Close()

			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write(vbCrLf & "!!EndDVGSummary!!" & vbCrLf)
			sw.Close()
			Dim i4 As Integer

			For i4 = 0 To VDMMain.dvgSummary.ViewCollection.Count - 1
				sw = New StreamWriter(GlobalVars.CQVFileName, True)
				sw.Write("!!StartDVGSummaryAlternate!!" & vbCrLf)
				sw.Close()
				fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
				VDMMain.dvgSummary.ViewCollection(i4).SaveLayoutToStream(fs, DevExpress.Utils.OptionsLayoutBase.FullLayout)
				fs.Close()
				sw = New StreamWriter(GlobalVars.CQVFileName, True)
				sw.Write(vbCrLf & "!!EndDVGSummaryAlternate!!" & vbCrLf)
				sw.Close()
			Next

			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write("!!StartChartInfo!!" & vbCrLf)
			sw.Close()
			fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
			' The chart is saved, then its End marker and the Pivot Start marker are written with
			' one writer before the pivot layout is appended.
			VDMMain.ChartControl1.SaveToStream(fs)
			fs.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write(vbCrLf & "!!EndChartInfo!!" & vbCrLf)
			sw.Write("!!StartPivotInfo!!" & vbCrLf)
			sw.Close()
			fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
			VDMMain.pvtDetails.SaveLayoutToStream(fs, DevExpress.Utils.OptionsLayoutBase.FullLayout)
			fs.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write(vbCrLf & "!!EndPivotInfo!!" & vbCrLf)
			sw.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write("!!StartFilterInfo!!" & vbCrLf)
			sw.Close()
			fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
			' The filter, grouping, summary and sorting tree lists are each exported as XML into
			' their own framed block, in that order.
			VDMMain.TLFilter.ExportToXml(fs)
			fs.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write(vbCrLf & "!!EndFilterInfo!!" & vbCrLf)
			sw.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write("!!StartGroupInfo!!" & vbCrLf)
			sw.Close()
			fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
			VDMMain.TLGrouping.ExportToXml(fs)
			fs.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write(vbCrLf & "!!EndGroupInfo!!" & vbCrLf)
			sw.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write("!!StartSummaryInfo!!" & vbCrLf)
			sw.Close()
			fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
			VDMMain.TLSummary.ExportToXml(fs)
			fs.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write(vbCrLf & "!!EndSummaryInfo!!" & vbCrLf)
			sw.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write("!!StartSortingInfo!!" & vbCrLf)
			sw.Close()
			fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
			VDMMain.TLSorting.ExportToXml(fs)
			fs.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write(vbCrLf & "!!EndSortingInfo!!" & vbCrLf)
			sw.Close()
			' PrepReportTables runs immediately before VDMReportTablesDataset is written, so the
			' dataset reflects Report at save time.
			PrepReportTables(Report)
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write("!!StartTableInfo!!" & vbCrLf)
			sw.Close()
			fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
			' WriteSchema stores the table structure along with the rows, so column types travel
			' with the data.
			VDMReportTablesDataset.WriteXml(fs, XmlWriteMode.WriteSchema)
			fs.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write(vbCrLf & "!!EndTableInfo!!" & vbCrLf)
			sw.Close()

			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write("!!StartMDXColumnInfo!!" & vbCrLf)
			sw.Close()
			fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
			' The MDX column-group, row-group and measure tree lists follow as three more XML
			' blocks.
			VDMMain.TLColumnGroups.ExportToXml(fs)
			fs.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write(vbCrLf & "!!EndMDXColumnInfo!!" & vbCrLf)
			sw.Close()

			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write("!!StartMDXRowInfo!!" & vbCrLf)
			sw.Close()
			fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
			VDMMain.TLRowGroups.ExportToXml(fs)
			fs.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write(vbCrLf & "!!EndMDXRowInfo!!" & vbCrLf)
			sw.Close()

			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write("!!StartMDXMeasuresInfo!!" & vbCrLf)
			sw.Close()
			fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
			VDMMain.TLMeasures.ExportToXml(fs)
			fs.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write(vbCrLf & "!!EndMDXMeasuresInfo!!" & vbCrLf)
			sw.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write("!!StartNotesInfo!!" & vbCrLf)
			sw.Close()
			fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
			' Notes are stored as RTF inside their own block.
			VDMMain.TxtNotes.SaveDocument(fs, DevExpress.XtraRichEdit.DocumentFormat.Rtf)
			fs.Close()
			sw = New StreamWriter(GlobalVars.CQVFileName, True)
			sw.Write(vbCrLf & "!!EndNotesInfo!!" & vbCrLf)
			sw.Close()

			' Command tables are embedded only when the view asks for it, each one in its own
			' block. Fields within a CommandField line are separated by "||", Description is
			' always written empty, and the command text uses the same normalization and "<br/>"
			' encoding as the report tables.
			If Report.EmbededCommandTables Then
				For Each CTable In Report.CommandTables
					sw = New StreamWriter(GlobalVars.CQVFileName, True)
					sw.Write("!!StartCommandTable!!" & vbCrLf)
					sw.Write("!!Name!!" & CTable.Name & vbCrLf)
					For Each value In CTable.CValues
						sw.Write("!!CommandField!!" & value.Name & "||" & value.Description & "||" & value.FieldName & "||" & value.DataType & "||" & value.FieldEndCharacter & vbCrLf)
					Next
					sw.Write("!!ReplaceFieldNames!!" & CTable.ReplaceFieldNames & vbCrLf)
					sw.Write("!!Description!!" & vbCrLf)
					sw.Write("!!CommandString!!" & AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(CTable.CommandText).Replace(vbCrLf, "<br/>") & vbCrLf)
					sw.Write("!!EndCommandTable!!" & vbCrLf)
					sw.Close()
				Next

			End If

			'Save the finished report
			If FinishedReporting.Visible = True Then
				GlobalVars.SaveFinishedReport = True
			End If

			If GlobalVars.SaveFinishedReport Then
				GlobalVars.SaveFinishedReport = False

				Dim X As Integer
				' ReportsSaved starts empty for this save. The stored sub-report loop below skips
				' any sub-report whose name is in it by that point.
				ReportsSaved = New List(Of String)
				' With one designer document, the active report becomes the finished report. With
				' several, document 0 is the finished report and each other document is a
				' sub-report; for example, 3 documents give one FinishedReport block and two
				' SubReport blocks. Each document is activated first because serialization reads
				' ActiveDesignPanel.
				If FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count = 1 Then
					sw = New StreamWriter(GlobalVars.CQVFileName, True)
					sw.Write("!!StartFinishedReport!!" & vbCrLf)
					sw.Close()
					AppendTextWithoutBom(GlobalVars.CQVFileName, SerializeReportLayoutXml(FinishedReporting.ReportDesigner1.ActiveDesignPanel.Report))
					sw = New StreamWriter(GlobalVars.CQVFileName, True)
					sw.Write(vbCrLf & "!!EndFinishedReport!!" & vbCrLf)
					sw.Close()
					UpdateFinishedReportArray(Report)
				Else
					For X = 0 To FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
						If X = 0 Then
							sw = New StreamWriter(GlobalVars.CQVFileName, True)
							sw.Write("!!StartFinishedReport!!" & vbCrLf)
							sw.Close()
							FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.Documents(X).Control)
							AppendTextWithoutBom(GlobalVars.CQVFileName, SerializeReportLayoutXml(FinishedReporting.ReportDesigner1.ActiveDesignPanel.Report))
							' Setting ReportState to None after serializing marks the document as
							' not modified in the designer.
							FinishedReporting.ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
							sw = New StreamWriter(GlobalVars.CQVFileName, True)
							sw.Write(vbCrLf & "!!EndFinishedReport!!" & vbCrLf)
							sw.Close()
							UpdateFinishedReportArray(Report)
						Else
							sw = New StreamWriter(GlobalVars.CQVFileName, True)
							sw.Write("!!StartSubReport!!" & vbCrLf)
							sw.Close()
							FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.Documents(X).Control)
							AppendTextWithoutBom(GlobalVars.CQVFileName, SerializeReportLayoutXml(FinishedReporting.ReportDesigner1.ActiveDesignPanel.Report))
							FinishedReporting.ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
							sw = New StreamWriter(GlobalVars.CQVFileName, True)
							sw.Write(vbCrLf & "!!EndSubReport!!" & vbCrLf)
							sw.Close()
							' After the last sub-report is written, document 0 is reactivated so
							' the designer ends on the main report.
							If X = FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1 Then
								FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.Documents(0).Control)
							End If
						End If
					Next
				End If
				' Stored sub-reports are written line by line from Report.SubReports, except those
				' whose names are already in ReportsSaved, which avoids writing the same
				' sub-report twice.
				AddSubReportArray(Report, GlobalVars.CQVFileName)
				For x = 0 To Report.SubReports.Count - 1
					Dim ReportAlreadySaved As Boolean = False
					For y = 0 To ReportsSaved.Count - 1
						If Report.SubReports(x).Name = ReportsSaved(y) Then
							'skip this report is already saved here
							ReportAlreadySaved = True
							Exit For
						End If
					Next
					If Not (ReportAlreadySaved) Then
						sw = New StreamWriter(GlobalVars.CQVFileName, True)
						sw.Write("!!StartSubReport!!" & vbCrLf)
						For y = 0 To Report.SubReports(x).Report.Count - 1
							sw.WriteLine(Report.SubReports(x).Report(y))
						Next
						sw.Write("!!EndSubReport!!" & vbCrLf)
						sw.Close()
					End If
				Next

				' Every open document is activated in turn so its ReportState can be reset,
				' because ReportState is only reachable through ActiveDesignPanel.
				If FinishedReporting.Visible Then
					For X = 0 To FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
						FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.Documents(X).Control)
						FinishedReporting.ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
					Next
				End If

			ElseIf Report.FinishedReport.Count > 0 Then
				Dim X As Integer
				GlobalVars.SaveFinishedReport = False
				sw = New StreamWriter(GlobalVars.CQVFileName, True)
				sw.Write("!!StartFinishedReport!!" & vbCrLf)
				For X = 0 To Report.FinishedReport.Count - 1
					sw.WriteLine(Report.FinishedReport(X))
				Next

				sw.Write("!!EndFinishedReport!!" & vbCrLf)
				sw.Close()

				For x = 0 To Report.SubReports.Count - 1
					sw = New StreamWriter(GlobalVars.CQVFileName, True)
					sw.Write("!!StartSubReport!!" & vbCrLf)
					For y = 0 To Report.SubReports(x).Report.Count - 1
						sw.WriteLine(Report.SubReports(x).Report(y))
					Next
					sw.Write("!!EndSubReport!!" & vbCrLf)
					sw.Close()
				Next
			End If

			' Dashboard data follows the same rule as finished reports: the visible designer is
			' saved live and the flag is reset, otherwise any stored Report.Visualize lines are
			' rewritten as they are.
			If Visualize.Visible Then
				GlobalVars.SaveVisualizeData = True
			End If

			If GlobalVars.SaveVisualizeData Then
				GlobalVars.SaveVisualizeData = False

				sw = New StreamWriter(GlobalVars.CQVFileName, True)
				sw.Write("!!StartVisualizeData!!" & vbCrLf)
				sw.Close()
				GlobalVars.VisualizeDataSaveFileStream = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
				' The dashboard XML is written through the shared GlobalVars stream, which is
				' closed before the End marker is appended.
				Visualize.DashboardDesigner1.Dashboard.SaveToXml(GlobalVars.VisualizeDataSaveFileStream)
				GlobalVars.VisualizeDataSaveFileStream.Close()
				sw = New StreamWriter(GlobalVars.CQVFileName, True)
				sw.Write(vbCrLf & "!!EndVisualizeData!!" & vbCrLf)
				sw.Close()

				UpdateVisualizeDataArray(Report)
			ElseIf Report.Visualize.Count > 0 Then
				Dim X As Integer
				GlobalVars.SaveVisualizeData = False
				sw = New StreamWriter(GlobalVars.CQVFileName, True)
				sw.Write("!!StartVisualizeData!!" & vbCrLf)
				For X = 0 To Report.Visualize.Count - 1
					sw.WriteLine(Report.Visualize(X))
				Next
				sw.Write("!!EndVisualizeData!!" & vbCrLf)
				sw.Close()
			End If

			' For a multi-query run, WriteSavedDataSet writes the data. Otherwise the single
			' filtered binding table is renamed "Details" (this changes the shared table's name)
			' and written with its schema inside DetailData markers.
			If GlobalVars.SaveViewWithData AndAlso GlobalVars.RunInfo IsNot Nothing AndAlso GlobalVars.RunInfo.MultiQuery Then
				WriteSavedDataSet(GlobalVars.CQVFileName, Report)

			ElseIf GlobalVars.SaveViewWithData Then
				sw = New StreamWriter(GlobalVars.CQVFileName, True)
				sw.Write("!!StartDetailData!!" & vbCrLf)
				sw.Close()
				fs = New FileStream(GlobalVars.CQVFileName, FileMode.Append)
				GlobalVars.AppConnections.BindingTableFiltered.TableName = "Details"
				GlobalVars.AppConnections.BindingTableFiltered.WriteXml(fs, XmlWriteMode.WriteSchema)
				fs.Close()
				sw = New StreamWriter(GlobalVars.CQVFileName, True)
				sw.Write(vbCrLf & "!!EndDetailData!!" & vbCrLf)
				sw.Close()
			End If

			' Historical linking is updated only after the whole file has been written without an
			' exception.
			UpdateHistoricalLinking()

		Catch ex As Exception
			' A bare Throw keeps the original stack trace. Otherwise the error is logged with code
			' 3179 and the view name, or "" when no view is loaded, and then shown to the user.
			If throwOnError Then
				Throw
			End If
			GlobalVars.WriteLog(GlobalVars.ProcessID, If(GlobalVars.RunInfo?.View?.ViewName, ""), "Error saving View: " & ex.Message, False, "", "Error", 3179, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
			XtraMessageBox.Show("Error saving View: " & ex.Message, "Error")
		Finally
			' Disposing an already-closed writer or stream has no effect, so both are disposed
			' unconditionally to cover an exception that left either one open.
			If sw IsNot Nothing Then sw.Dispose()
			If fs IsNot Nothing Then fs.Dispose()
		End Try
	End Sub

End Module
