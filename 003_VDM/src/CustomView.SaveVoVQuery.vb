' Saves a view definition to a .vdmv text file and provides helpers that find report tables by
' name or alias, split qualified table names, and build table links. The file starts with
' single-line records, each a tag between "!!" markers followed by fields separated by "!!". After
' those come blocks that each sit between a start marker and an end marker: grid, chart and pivot
' layouts, table dataset XML, finished report layouts and dashboard XML. For each block a
' StreamWriter and an append-mode FileStream take turns on the same path, and each must be closed
' before the other opens it. The save reads shared state such as the GlobalVars flags,
' GroupTotalsInfo, GaugeProp and the controls on VDMMain. Under Option Compare Text, every "=" and
' "<>" string comparison here ignores case.
Option Compare Text

Imports System.IO
Imports System.Data.SqlClient
Imports DevExpress.Charts.Model
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.UserDesigner
Imports System.Data.Common
Imports DevExpress.XtraSpreadsheet.Commands
Imports DevExpress.XtraBars
Imports DevExpress.DashboardWin.ViewModel
Imports System.Web.Services.Discovery
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.Mvvm.Native
Imports System.ComponentModel
Imports DevExpress.DataAccess.Sql
Imports DevExpress.DashboardCommon


Partial Module CustomView

    'ReportsSaved is used to store which sub-reports have been saved as a finished report that can be used in other reports.  This variable is defined when we save the view.

    ''' <summary>
    ''' This function is used to save the viewinfo class structure to a file.  The class structure that is used in the query builder is no longer compatable with the class structure that is used in the final report.
    ''' </summary>
    Public Sub SaveVoVQuery(ByVal Report As ViewInfo, Optional ByVal VoVBuilder As Boolean = False, Optional ByVal throwOnError As Boolean = False)
        ' OutFile and OutStream are reused for every segment of the file; the outer Finally closes
        ' whichever one an exception leaves open.
        Dim OutFile As StreamWriter = Nothing
        Dim OutStream As FileStream = Nothing
        Dim Count As Integer
        Dim CountField As Integer = 0
        Dim WindowID As String
        Dim ntIndx As Integer = 0
        Dim parmName As String = ""
        Try
            ' Any exception raised here reaches the outer Catch before the output file is opened,
            ' so a failed validation writes nothing.
            ValidateNativeParameterSerialization(Report)
            Try
                ' Table locations are refreshed only when the view being saved is the one
                ' currently running; the empty Catch keeps a failed refresh from stopping the
                ' save.
                If GlobalVars.RunInfo IsNot Nothing AndAlso GlobalVars.RunInfo.View Is Report Then
                    VDMMain.UpdateTableLocations(False, True)
                End If
            Catch
            End Try

            ' Runs before any output is produced, so every record below is read from the
            ' normalized report.
            NormalizeFinishedReportSerialization(Report)

            WindowID = Report.ViewName
            ' Only names ending in .vdmv with VoVOption SingleSummary or BuildDataSet are written,
            ' and both tests ignore case: "Sales.VDMV" with "singlesummary" qualifies. Any other
            ' combination leaves the method doing nothing.
            If Path.GetExtension(WindowID) = ".vdmv" And (Report.VoVOption = "SingleSummary" Or Report.VoVOption = "BuildDataSet") Then
                If Directory.Exists(GlobalVars.VDMSettings.DefaultViewDirectory) = False Then
                    Directory.CreateDirectory(GlobalVars.VDMSettings.DefaultViewDirectory)
                End If
                ' Opening without the append flag overwrites an existing file; every later writer
                ' and stream opens the same path in append mode.
                OutFile = New StreamWriter(WindowID)
                Count = 0
                ' The version record is written first, followed by the designer bridge settings
                ' written under their own tag.
                OutFile.Write("!!Version!!" & GlobalVars.AppVersion().ToString() & vbCrLf)
                Report.FRDesignerBridgitSettings.WriteLine(OutFile, "FRDesignerBridgitSettings")

                For Count = 0 To Report.SourceTables.Count - 1
                    OutFile.Write("!!SourceTables!!" & Report.SourceTables(Count) & vbCrLf)
                Next
                OutFile.Write("!!VoVGroupLevel!!" & Report.VoVGroupLevel & vbCrLf)
                OutFile.Write("!!VoVOption!!" & Report.vovoption & vbCrLf)
                For Count = 0 To Report.VoVJobs.Count - 1
                    OutFile.Write("!!VoVJob!!" & Report.VoVJobs(Count).ViewName & vbCrLf)
                Next

                ' With more than one connection, each ReportTable record carries the table's
                ' connection between Width and commandtable, giving 11 fields after the tag.
                ' Otherwise that field is left out and there are 10.
                If RetrieveReportConnections(Report).Count > 1 Then
                    'if you have a cloud connection, save REPTABLES WITH EXPLICIT CONNECTION TO SPPROCESSINGVIEW
                    For Count = 0 To Report.ReportTables.Count - 1
                        ' CRLF pairs in the command text become "<br/>", so multi-line SQL stays
                        ' on one record line.
                        OutFile.Write("!!ReportTable!!" & Report.ReportTables(Count).TableName & "!!" &
                                      Report.ReportTables(Count).TableAlias & "!!" &
                                      Report.ReportTables(Count).TablePrefix & "!!" &
                                      Report.ReportTables(Count).Top & "!!" &
                                      Report.ReportTables(Count).Left & "!!" &
                                      Report.ReportTables(Count).Height & "!!" &
                                      Report.ReportTables(Count).Width & "!!" &
                                      Report.ReportTables(Count).connection & "!!" &
                                      Report.ReportTables(Count).commandtable & "!!" & AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(Report.ReportTables(Count).commandtext).Replace(vbCrLf, "<br/>") & "!!" &
                                      Report.ReportTables(Count).ReplaceFieldNames & vbCrLf)
                    Next
                Else

                    For Count = 0 To Report.ReportTables.Count - 1
                        OutFile.Write("!!ReportTable!!" & Report.ReportTables(Count).TableName & "!!" &
                                      Report.ReportTables(Count).TableAlias & "!!" &
                                      Report.ReportTables(Count).TablePrefix & "!!" &
                                      Report.ReportTables(Count).Top & "!!" &
                                      Report.ReportTables(Count).Left & "!!" &
                                      Report.ReportTables(Count).Height & "!!" &
                                      Report.ReportTables(Count).Width & "!!" &
                                      Report.ReportTables(Count).commandtable & "!!" & AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(Report.ReportTables(Count).commandtext).Replace(vbCrLf, "<br/>") & "!!" &
                                      Report.ReportTables(Count).ReplaceFieldNames & vbCrLf)
                    Next
                End If

                ' Links are stored on their source table, so walking VDMSourceTables emits each
                ' link once as a TableLink record with six fields.
                For Count = 0 To Report.VDMSourceTables.Count - 1
                    For ntIndx = 0 To Report.VDMSourceTables(Count).Links.Count - 1
                        OutFile.Write("!!TableLink!!" & Report.VDMSourceTables(Count).Links(ntIndx).SourceTable & "!!" &
                                      Report.VDMSourceTables(Count).Links(ntIndx).SourceField & "!!" &
                                      Report.VDMSourceTables(Count).Links(ntIndx).DestinationTable & "!!" &
                                      Report.VDMSourceTables(Count).Links(ntIndx).DestinationField & "!!" &
                                      Report.VDMSourceTables(Count).Links(ntIndx).Type & "!!" &
                                      Report.VDMSourceTables(Count).Links(ntIndx).Operand & vbCrLf)
                    Next
                Next
                ' Only the name is written here. A parameter is skipped when its name matches the
                ' one just before it, so only adjacent duplicates collapse: names A, a, B, A give
                ' the lines A, B, A.
                parmName = ""
                For Count = 0 To Report.Parameters.Count - 1
                    Dim parm As ViewParameter = Report.Parameters(Count)
                    If parm.Name <> parmName Then
                        OutFile.Write("!!ViewParameter!!" & parm.Name & vbCrLf)
                    End If
                    parmName = parm.Name
                Next
                ' Formula fields come from the main form's field list, not from Report. Only
                ' entries starting with "@VDM" are saved, and none are saved in VoV builder mode.
                If Not VoVBuilder Then
                    For CountField = 0 To VDMMain.lstReportFields.Items.Count - 1
                        If VDMMain.lstReportFields.Items(CountField).ToString.StartsWith("@VDM") Then
                            OutFile.Write("!!FormulaFields!!" & VDMMain.lstReportFields.Items(CountField).ToString & vbCrLf)
                        End If
                    Next
                End If
                For Count = 0 To Report.VoVColumnOrder.Count - 1
                    OutFile.Write("!!ColumnOrder!!" & Report.VoVColumnOrder(Count).ToString & vbCrLf)
                Next
                For Count = 0 To Report.HiddenColumns.Count - 1
                    OutFile.Write("!!HideColumn!!" & Report.HiddenColumns(Count).ToString & vbCrLf)
                Next
                For Count = 0 To Report.FormattingViewSpecific.Count - 1
                    OutFile.Write("!!FormattingViewSpecific" & Report.FormattingViewSpecific(Count).ToString & vbCrLf)
                Next

                For Count = 0 To Report.ViewConnectionList.Count - 1
                    OutFile.Write("!!ViewConnection!!" & Report.ViewConnectionList(Count) & vbCrLf)
                Next

                OutFile.Write("!!FinishedReportDataTable!!" & Report.FinishedReportDatatable & vbCrLf)
                ' Group totals come from the global GroupTotalsInfo. Item 0 of each entry is a
                ' string array that is joined with commas, and item 1 follows it:
                ' {"Region","City"} with "Sum" gives "!!GroupTotals!!Region,City!!Sum".
                For Count = 0 To GlobalVars.GroupTotalsInfo.Count - 1
                    Dim CurrentGroupArrayList As ArrayList = GlobalVars.GroupTotalsInfo(Count)
                    Dim GroupArray() As String = CurrentGroupArrayList(0)
                    Dim GroupTotalFields As String = ""
                    For CountGroup As Integer = 0 To GroupArray.Count - 1
                        If CountGroup = GroupArray.Count - 1 Then
                            GroupTotalFields += GroupArray(CountGroup)
                        Else
                            GroupTotalFields += GroupArray(CountGroup) & ","
                        End If
                    Next
                    OutFile.Write("!!GroupTotals!!" & GroupTotalFields & "!!" & CurrentGroupArrayList(1) & vbCrLf)
                Next
                OutFile.Write("!!SummaryPivotTable!!" & Report.SummaryPivotTable & vbCrLf)
                ' The expandable-groups setting is read from the checkbox on the main form rather
                ' than from the report.
                OutFile.Write("!!ExpandableGroups!!" & VDMMain.chkExpandableExcelGroups.Checked & vbCrLf)
                OutFile.Write("!!VisualizeAutoRefresh!!" & Report.VisualizeAutoRefresh & vbCrLf)
                OutFile.Write("!!VisualizeInterval!!" & CStr(Report.VisualizeInterval) & vbCrLf)
                OutFile.Write("!!VisualizeSlideShow!!" & CStr(Report.VisualizeSlideShow) & vbCrLf)
                OutFile.Write("!!VisualizeSlideShowInterval!!" & CStr(Report.VisualizeSlideShowInterval) & vbCrLf)
                OutFile.Write("!!RestoreBetweenSlides!!" & Report.RestoreBetweenSlides & vbCrLf)
                OutFile.Write("!!DefaultControl!!" & Report.DefaultControl & vbCrLf)
                ' Gauge settings come from the global GaugeProp, and each colour is saved by its
                ' Name.
                OutFile.Write("!!GaugeValue!!" & GlobalVars.GaugeProp.Value & vbCrLf)
                OutFile.Write("!!GaugeAggregate!!" & GlobalVars.GaugeProp.Aggregate & vbCrLf)
                OutFile.Write("!!GaugeTotal!!" & GlobalVars.GaugeProp.ShowTotal & vbCrLf)
                OutFile.Write("!!GaugeBackGround!!" & GlobalVars.GaugeProp.BackGroundColor.Name & vbCrLf)
                OutFile.Write("!!GaugeTitleColor!!" & GlobalVars.GaugeProp.TitleTotalColor.Name & vbCrLf)
                OutFile.Write("!!INORDER!!" & Report.INORDER & vbCrLf)
                OutFile.Write("!!VoVUnionAll!!" & Report.VoVSettings.UnionAll & vbCrLf)
                OutFile.Write("!!VoVMergeColumns!!" & Report.VoVSettings.MergeColumns & vbCrLf)
                OutFile.Write("!!MDXCube!!" & Report.MDXCube & vbCrLf)
                OutFile.Write("!!NullValueText!!" & Report.NullValueText & vbCrLf)
                ' This second pass writes one full record for every non-Nothing parameter,
                ' including the repeated names the ViewParameter pass collapsed.
                For Count = 0 To Report.Parameters.Count - 1
                    Dim CurrentParameter As ViewParameter = Report.Parameters(Count)
                    Dim ListValues As String = ""
                    If CurrentParameter IsNot Nothing Then
                        ' Value-list items are written as "value||description" and joined with
                        ' commas: items (1, One) and (2, Two) give "1||One,2||Two".
                        For CountList = 0 To CurrentParameter.ValueList.Count - 1
                            If CountList = CurrentParameter.ValueList.Count - 1 Then
                                ListValues += CurrentParameter.ValueList(CountList).Value & "||" & CurrentParameter.ValueList(CountList).Description
                            Else
                                ListValues += CurrentParameter.ValueList(CountList).Value & "||" & CurrentParameter.ValueList(CountList).Description & ","
                            End If
                        Next
                        ' The default value is SQL-normalized only when DynamicDefaultValue is
                        ' True. Free-text fields that can hold SQL or expressions go through
                        ' NativeViewParameterRecords.EncodeText before being placed between "!!"
                        ' separators.
                        OutFile.Write("!!Parameter!!" & CurrentParameter.Name & "!!" & CurrentParameter.Type & "!!" & CurrentParameter.Dynamic & "!!" & NativeViewParameterRecords.EncodeText(If(CurrentParameter.DynamicDefaultValue, AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(CurrentParameter.DefaultValue), CurrentParameter.DefaultValue)) & "!!" & ListValues & "!!" &
                                      NativeViewParameterRecords.EncodeText(AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(CurrentParameter.DynamicQuery)) & "!!" &
                                      CurrentParameter.DataType & "!!" & CurrentParameter.ObjectIdentifier & "!!" & CurrentParameter.Description & "!!" & CurrentParameter.PromptPage & "!!" & CurrentParameter.Order & "!!" & CurrentParameter.Enabled & "!!" &
                                      CurrentParameter.VariableFilter & "!!" & CurrentParameter.AllowSuppressSQL & "!!" & CurrentParameter.SQLStatement & "!!" & CurrentParameter.SuppressValue & "!!" & CurrentParameter.Required & "!!" & CurrentParameter.EnabledByParameter & "!!" & CurrentParameter.ParameterValue &
                                      "!!" & CurrentParameter.DialogType & "!!" & CurrentParameter.DateTimePickerType & "!!" & CurrentParameter.DateFormat & "!!" & CurrentParameter.TimeFormat & "!!" & CurrentParameter.DefaultQueryValue & "!!" & CurrentParameter.ResetOnSearch & "!!" & CurrentParameter.DynamicDefaultValue & "!!" & NativeViewParameterRecords.EncodeText(CurrentParameter.EnabledByExpression) & "!!" & CurrentParameter.RestrictList &
                                      "!!" & CurrentParameter.QueryOverride_Enabled & "!!" & CurrentParameter.QueryOverride_Dynamic & "!!" & NativeViewParameterRecords.EncodeText(CurrentParameter.QueryOverride_Value) & "!!" & NativeViewParameterRecords.EncodeText(CurrentParameter.QueryOverride_ParameterOverride) & "!!" & NativeViewParameterRecords.EncodeText(CurrentParameter.QueryOverride_ParameterOverrideValue) & "!!" & CurrentParameter.UseQueryDefaultValueForScheduling &
                                      vbCrLf)
                    End If

                Next
                ' Each variable filter is written as its name plus its encoded statement.
                For Count = 0 To Report.VariableFilters.Count - 1
                    OutFile.Write("!!VariableFilter!!" & Report.VariableFilters(Count).Name & "!!" & NativeViewParameterRecords.EncodeText(Report.VariableFilters(Count).Statement) & vbCrLf)
                Next
                OutFile.Write("!!NumberOfParameterPages!!" & Report.NumberOfParameterPages & vbCrLf)
                For Count = 0 To Report.SubReportLinks.Count - 1
                    ' The sub-report name and the report name are separated by a single "|", not
                    ' "!!".
                    OutFile.Write("!!SubReportLink!!" & Report.SubReportLinks(Count).SubReport & "|" & Report.SubReportLinks(Count).Report & vbCrLf)
                Next
                ' The writer must be closed here so the record lines reach the file before the
                ' binary and XML blocks are appended.
                OutFile.Close()
                OutStream = New FileStream(WindowID, FileMode.Append)
                OutStream.Close()
                'Save control info for DVG, pivot, and chart controls
                If VoVBuilder = False Then
                    OutFile = New StreamWriter(WindowID, True)
                    OutFile.Write("!!StartDVGDetails!!" & vbCrLf)
                    OutFile.Close()
                    OutStream = New FileStream(WindowID, FileMode.Append)
                    VDMMain.dvgReportResults.MainView.SaveLayoutToStream(OutStream, DevExpress.Utils.OptionsLayoutBase.FullLayout)
                    OutStream.Close()
                    OutFile = New StreamWriter(WindowID, True)
                    ' The leading CRLF puts the end marker on its own line even when the layout
                    ' does not end with a newline.
                    OutFile.Write(vbCrLf & "!!EndDVGDetails!!" & vbCrLf)
                    OutFile.Close()
                End If

                OutFile = New StreamWriter(WindowID, True)
                OutFile.Write("!!StartChartInfo!!" & vbCrLf)
                OutFile.Close()
                OutStream = New FileStream(WindowID, FileMode.Append)
                VDMMain.ChartControl1.SaveToStream(OutStream)
                OutStream.Close()
                OutFile = New StreamWriter(WindowID, True)
                ' This writer stays open to write both the chart end marker and the pivot start
                ' marker, then closes before the pivot stream opens.
                OutFile.Write(vbCrLf & "!!EndChartInfo!!" & vbCrLf)

                OutFile.Write("!!StartPivotInfo!!" & vbCrLf)
                OutFile.Close()
                OutStream = New FileStream(WindowID, FileMode.Append)
                VDMMain.pvtDetails.SaveLayoutToStream(OutStream, DevExpress.Utils.OptionsLayoutBase.FullLayout)
                OutStream.Close()
                OutFile = New StreamWriter(WindowID, True)
                OutFile.Write(vbCrLf & "!!EndPivotInfo!!" & vbCrLf)
                OutFile.Close()
                ' Runs just before VDMReportTablesDataset is serialized.
                PrepReportTables(Report)
                OutFile = New StreamWriter(WindowID, True)
                OutFile.Write("!!StartTableInfo!!" & vbCrLf)
                OutFile.Close()
                OutStream = New FileStream(WindowID, FileMode.Append)
                ' WriteSchema stores the schema with the rows, so column types can be rebuilt from
                ' the block alone.
                VDMReportTablesDataset.WriteXml(OutStream, XmlWriteMode.WriteSchema)
                OutStream.Close()
                OutFile = New StreamWriter(WindowID, True)
                OutFile.Write(vbCrLf & "!!EndTableInfo!!" & vbCrLf)
                OutFile.Close()
                'Save an opened finished report
                If FinishedReporting.Visible Then
                    GlobalVars.SaveFinishedReport = True
                End If

                If GlobalVars.SaveFinishedReport = True Then
                    GlobalVars.SaveFinishedReport = False
                    ' A fresh list is created before the layouts are written; the sub-report loop
                    ' below checks it to skip reports already present.
                    ReportsSaved = New List(Of String)
                    ' With one designer document, its layout becomes the finished report. With
                    ' several, document 0 is the finished report and the others become
                    ' sub-reports.
                    If FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count = 1 Then
                        OutFile = New StreamWriter(WindowID, True)
                        OutFile.Write("!!StartFinishedReport!!" & vbCrLf)
                        OutFile.Close()
                        AppendTextWithoutBom(WindowID, SerializeReportLayoutXml(FinishedReporting.ReportDesigner1.ActiveDesignPanel.Report))
                        OutFile = New StreamWriter(WindowID, True)
                        OutFile.Write(vbCrLf & "!!EndFinishedReport!!" & vbCrLf)
                        OutFile.Close()
                        UpdateFinishedReportArray(Report)
                    Else
                        For Counter As Integer = 0 To FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1
                            If Counter = 0 Then
                                OutFile = New StreamWriter(WindowID, True)
                                OutFile.Write("!!StartFinishedReport!!" & vbCrLf)
                                OutFile.Close()

                                ' Serialization reads ActiveDesignPanel, so each document is
                                ' activated first. Setting ReportState to None then marks the
                                ' panel as unmodified.
                                FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.Documents(Counter).Control)
                                AppendTextWithoutBom(WindowID, SerializeReportLayoutXml(FinishedReporting.ReportDesigner1.ActiveDesignPanel.Report))
                                FinishedReporting.ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
                                OutFile = New StreamWriter(WindowID, True)
                                OutFile.Write(vbCrLf & "!!EndFinishedReport!!" & vbCrLf)
                                OutFile.Close()
                                UpdateFinishedReportArray(Report)
                            Else
                                OutFile = New StreamWriter(WindowID, True)
                                OutFile.Write("!!StartSubReport!!" & vbCrLf)
                                OutFile.Close()
                                FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.Documents(Counter).Control)
                                AppendTextWithoutBom(WindowID, SerializeReportLayoutXml(FinishedReporting.ReportDesigner1.ActiveDesignPanel.Report))
                                FinishedReporting.ReportDesigner1.ActiveDesignPanel.ReportState = ReportState.None
                                OutFile = New StreamWriter(WindowID, True)
                                OutFile.Write(vbCrLf & "!!EndSubReport!!" & vbCrLf)
                                OutFile.Close()
                                ' After the last sub-report, document 0 is activated again so the
                                ' designer is left on the main report.
                                If Counter = FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.Documents.Count - 1 Then
                                    FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.ActivateDocument(FinishedReporting.ReportDesigner1.XtraTabbedMdiManager.View.Documents(0).Control)
                                End If

                            End If
                        Next
                    End If
                    ' Stored sub-reports are then appended from their saved lines, except those
                    ' whose Name matches an entry in ReportsSaved, ignoring case.
                    AddSubReportArray(Report, GlobalVars.CQVFileName)
                    For CountSubReports As Integer = 0 To Report.SubReports.Count - 1
                        Dim FRAdded As Boolean = False
                        For CountCheckReports As Integer = 0 To ReportsSaved.Count - 1
                            If Report.SubReports(CountSubReports).Name = ReportsSaved.Item(CountCheckReports) Then
                                FRAdded = True
                                Exit For
                            End If
                        Next
                        If FRAdded = False Then
                            OutFile = New StreamWriter(WindowID, True)
                            OutFile.Write("!!StartSubReport!!" & vbCrLf)
                            For Index As Integer = 0 To Report.SubReports(CountSubReports).Report.Count - 1
                                OutFile.WriteLine(Report.SubReports(CountSubReports).Report(Index))
                            Next
                            OutFile.Write("!!EndSubReport!!" & vbCrLf)
                            OutFile.Close()
                        End If

                    Next
                ElseIf Report.FinishedReport.Count > 0 Then
                    GlobalVars.SaveFinishedReport = False
                    OutFile = New StreamWriter(WindowID, True)
                    OutFile.Write("!!StartFinishedReport!!" & vbCrLf)
                    For Index As Integer = 0 To Report.FinishedReport.Count - 1
                        OutFile.WriteLine(Report.FinishedReport(Index))
                    Next
                    OutFile.Write("!!EndFinishedReport!!" & vbCrLf)
                    OutFile.Close()
                    For CountSubReports As Integer = 0 To Report.SubReports.Count - 1
                        OutFile = New StreamWriter(WindowID, True)
                        OutFile.Write("!!StartSubReport!!" & vbCrLf)
                        For Index As Integer = 0 To Report.SubReports(CountSubReports).Report.Count - 1
                            OutFile.WriteLine(Report.SubReports(CountSubReports).Report(Index))
                        Next
                        OutFile.Write("!!EndSubReport!!" & vbCrLf)
                        OutFile.Close()
                    Next
                End If

                ' The dashboard follows the same pattern: a visible Visualize form forces a live
                ' save, and the flag is cleared on use.
                If Visualize.Visible Then
                    GlobalVars.SaveVisualizeData = True
                End If
                If GlobalVars.SaveVisualizeData = True Then
                    GlobalVars.SaveVisualizeData = False
                    OutFile = New StreamWriter(WindowID, True)
                    OutFile.Write("!!StartVisualizeData!!" & vbCrLf)
                    OutFile.Close()
                    GlobalVars.VisualizeDataSaveFileStream = New FileStream(WindowID, FileMode.Append)
                    ' The dashboard XML is streamed through the global file stream, which is
                    ' closed before the end marker's writer opens.
                    Visualize.DashboardDesigner1.Dashboard.SaveToXml(GlobalVars.VisualizeDataSaveFileStream)
                    GlobalVars.VisualizeDataSaveFileStream.Close()
                    OutFile = New StreamWriter(WindowID, True)
                    OutFile.Write(vbCrLf & "!!EndVisualizeData!!" & vbCrLf)
                    OutFile.Close()
                    UpdateVisualizeDataArray(Report)
                ElseIf Report.Visualize.Count > 0 Then
                    GlobalVars.SaveVisualizeData = False
                    OutFile = New StreamWriter(WindowID, True)
                    OutFile.Write("!!StartVisualizeData!!" & vbCrLf)
                    For Index As Integer = 0 To Report.Visualize.Count - 1
                        OutFile.WriteLine(Report.Visualize(Index))
                    Next
                    OutFile.Write("!!EndVisualizeData!!" & vbCrLf)
                    OutFile.Close()
                End If

                ' Data rows are added only when the global flag is set and the save is not from
                ' the VoV builder.
                If GlobalVars.SaveViewWithData = True AndAlso Not VoVBuilder Then
                    WriteSavedDataSet(WindowID, Report)
                End If

                ' Each nested VoV job is saved under this view's name with SaveViewWithData forced
                ' False. The Finally restores the caller's value even if a nested save throws.
                Dim SavedSaveWithData As Boolean = GlobalVars.SaveViewWithData
                Try
                    GlobalVars.SaveViewWithData = False
                    For Count = 0 To Report.VoVJobs.Count - 1
                        SaveViewFromVoV(Report.VoVJobs(Count), Report.ViewName)
                    Next
                Finally
                    GlobalVars.SaveViewWithData = SavedSaveWithData
                End Try
            End If
        Catch ex As Exception
            ' With throwOnError the exception is rethrown without logging or a message. Otherwise
            ' it is logged with code 3184 and shown to the user; the view name is empty when
            ' RunInfo is Nothing.
            If throwOnError Then Throw
            GlobalVars.WriteLog(GlobalVars.ProcessID, If(GlobalVars.RunInfo Is Nothing, "", GlobalVars.RunInfo.View.ViewName), "Error saving VoV Query. " & ex.Message, False, "", "Error", 3184, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error saving VoV Query. " & ex.Message, "Error")
        Finally
            ' Both are closed in Finally whether or not they are already closed, since closing a
            ' closed stream or writer has no effect.
            If OutStream IsNot Nothing Then OutStream.Close()
            If OutFile IsNot Nothing Then OutFile.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first report table whose TableName matches, ignoring case, or Nothing when none
    ''' matches or the list is empty.
    ''' </summary>
    Private Function ReturnVDMTable(ByVal Report As ViewInfo, ByVal TableName As String) As VDMTable
        For CountReportTables = 0 To Report.ReportTables.Count - 1 'Nested Loop issues
            If Report.ReportTables(CountReportTables).TableName = TableName Then
                Return Report.ReportTables(CountReportTables)
            End If

        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' An alias match anywhere in the list wins over a name match. If table A is named "dbo.Orders"
    ''' with alias "Orders" and table B is named "Orders", looking up "Orders" returns A.
    ''' </summary>
    Private Function ReturnVDMTableByAlias(ByVal Report As ViewInfo, ByVal TableName As String) As VDMTable
        For CountReportTables = 0 To Report.ReportTables.Count - 1 'Nested Loop issues
            If Report.ReportTables(CountReportTables).TableAlias = TableName Then
                Return Report.ReportTables(CountReportTables)
            End If
        Next
        For CountReportTables = 0 To Report.ReportTables.Count - 1 'Nested Loop issues
            If Report.ReportTables(CountReportTables).TableName = TableName Then
                Return Report.ReportTables(CountReportTables)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Splits on dots. Two parts become prefix and alias; with three parts the first two form the
    ''' prefix: "db.dbo.Orders" gives prefix "db.dbo" and alias "Orders". Four or more parts leave
    ''' both unchanged. A name with no dot gets an empty prefix and the full name as alias.
    ''' </summary>
    Private Sub SetVDMTablePrefix(Table As VDMTable)

        If Table.TableName.Contains(".") = True Then
            Dim TableParts() As String = Split(Table.TableName, ".")
            If TableParts.Count = 2 Then
                Table.TablePrefix = TableParts(0)
                Table.TableAlias = TableParts(1)
            ElseIf TableParts.Count = 3 Then
                Table.TablePrefix = TableParts(0) & "." & TableParts(1)
                Table.TableAlias = TableParts(2)
            End If
        Else
            Table.TablePrefix = ""
            Table.TableAlias = Table.TableName
        End If
    End Sub
    Private Sub AddVDMLink(ByVal Report As ViewInfo, ByVal SourceTable As VDMTable, ByVal DestinationTable As VDMTable, ByVal LinkStatement As String, ByVal Type As String)
        Dim NewLink As New VDMTableLink
        ' Each table's "Name." qualifier is removed with case-sensitive Replace, then the text is
        ' split on " = ". With tables dbo.Orders and dbo.Customers, "dbo.Orders.CustID =
        ' dbo.Customers.ID" gives "CustID" and "ID". The statement must contain " = " with those
        ' spaces, or LinkParts(1) raises.
        Dim LinkParts() As String = Split(LinkStatement.Replace(SourceTable.TableName & ".", "").Replace(DestinationTable.TableName & ".", ""), " = ")
        NewLink.Type = Type
        NewLink.SourceTable = SourceTable.TableAlias
        NewLink.DestinationTable = DestinationTable.TableAlias
        NewLink.LegacyStatement = LinkStatement
        NewLink.SourceField = LinkParts(0)
        NewLink.DestinationField = LinkParts(1)
        ' The source table is added to VDMSourceTables only once, and the link goes on its Links
        ' list. That is where the TableLink records in SaveVoVQuery read it from.
        If Report.VDMSourceTables.Contains(SourceTable) = False Then
            Report.VDMSourceTables.Add(SourceTable)
        End If
        SourceTable.Links.Add(NewLink)
    End Sub

End Module
