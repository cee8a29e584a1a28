' Rebuilds a saved view from a list of text lines into a ViewInfo, and pushes the same settings
' into the VDMMain form, its tree lists and chart controls, and VDMMapProperty. Each line is split
' on "!!" and handled according to its tag. Single-line records set one or a few values. Start/End
' block records gather the following lines into memory streams, a temporary XML file or raw line
' lists, and hand them to the form's apply routines. After the loop, the collected table XML, the
' grouping and the client-side grouped field names are applied in a fixed order, so table and
' group records take effect only once the whole list has been read. The load also sets module-wide
' state such as LoadedView, ProcessingVoVSingleView, HasSavedData, RestoreSummaryGridLayout,
' VDMConnectionProfile and LastTableNames; an exception stops the parse and is logged under the
' last step name.
Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraVerticalGrid.Rows
Imports Newtonsoft.Json
Imports ReportLayoutLoader

Partial Module CustomView

#Region "Load View Modules"
    ''' <summary>
    ''' Rebuilds a ViewInfo from the saved view lines and fills VDMMain and VDMMapProperty with the
    ''' settings as each line is read. The result depends on line order wherever a later record
    ''' reads a value set by an earlier one.
    ''' </summary>
    Public Function LoadViewFromArray(FileName As String, VoV As Boolean, CVArrayList As ArrayList) As ViewInfo
        ' A new ViewInfo is created on every call, and the records below only assign its
        ' properties or Add to its lists. Nothing in this object comes from a previously loaded
        ' view; any leftover state lives only in the form and in module-level variables.
        Dim sViewInfo As New ViewInfo
        ' This may be Nothing when no connection is selected. Every use below checks for that
        ' first.
        Dim sCreateTableStmt As ConnectionSchema = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
        ' The error log in the Catch block uses RunInfo.View.ViewName rather than this value, so
        ' the name written to the log can differ from the file being loaded.
        sViewInfo.ViewName = FileName
        If Not FileName = "" Then
            ' This is set before parsing, so it keeps the new name even if the load fails.
            LoadedView = FileName
            ' The index is declared outside the For loop so that the block cases can advance it
            ' while reading their lines. It is reused later as the counter of the client-side
            ' grouping loop, after the parse loop has finished with it.
            Dim i As Integer = 0
            ' The data set receives every TableInfo block and stays empty if the file has none. It
            ' is passed to PopulateTables only after the loop, so the table XML is never applied
            ' before all ReportTable and TableLink records have been collected.
            Dim ds As New DataSet
            Dim sSection As String = ""
            ' This stays empty unless a DateGroupingOptions record with Month, Year or Decile is
            ' read. An empty value is what reaches PopulateGroups when the file has no such
            ' record.
            Dim strGroupType As String = ""
            ' These three lists are local, so what the VoVJob and StartVoVView records put into
            ' them lasts only for this call. VoVJobs gets the value of every VoVJob line;
            ' VoVSummaryTypes only gets entries under the BuildDataSet rule further down.
            Dim VoVJobs As New List(Of String)
            Dim VoVSummaryTypes As New List(Of String)
            Dim VoVViews As New List(Of ArrayList)
            ' A single Try covers the whole parse and the post-processing. The first exception in
            ' any record ends the load; records already read remain applied to both the form and
            ' the ViewInfo.
            Try
                'If set to true, do not do certain tasks completed below for the View on a View basis
                ProcessingVoVSingleView = True
                ' The tree lists are cleared before reading, so imported XML and legacy items do
                ' not add to the previous view's nodes. The chart option combos,
                ' lstVariableFilters and lstReportFields are not cleared in this function.
                VDMMain.TLFilter.Nodes.Clear()
                VDMMain.TLGrouping.Nodes.Clear()
                VDMMain.TLSummary.Nodes.Clear()
                VDMMain.TLSorting.Nodes.Clear()
                ' The load always resets this module flag to False; no record in this function
                ' sets it back to True.
                HasMasterDeskTable = False

                ' The block sections below move i forward themselves, past their own end marker.
                ' The For loop then continues with the line after the block, so no block line is
                ' ever read as a record. The upper bound is evaluated only once, before the loop
                ' starts.
                For i = 0 To CVArrayList.Count - 1
                    ' Each record is one text line delimited by "!!" and starts with the
                    ' delimiter, so element 0 is empty, element 1 is the tag and values start at
                    ' element 2. For example, "!!GroupBy!!Region" splits into "", "GroupBy",
                    ' "Region". Marker lines such as "!!StartFilterInfo!!" split into three parts,
                    ' so they pass the Count > 2 check below.
                    Dim viewFields As String() = Split(CVArrayList(i), "!!")
                    ' Lines with fewer than three parts are skipped without a message. This
                    ' includes blank lines, lines that contain no "!!", and a bare "!!Tag" with no
                    ' trailing delimiter, which splits into only "" and "Tag".
                    If viewFields.Count > 2 Then
                        ' Option Compare Text makes every string comparison in this file
                        ' case-insensitive. That covers these tags, the "True" checks and the
                        ' end-marker matches, so "!!version!!" is treated the same as
                        ' "!!Version!!".
                        Select Case viewFields(1)
                            Case "Version"
                                sSection = "Version"
                                ' System.Version needs at least major and minor parts. A value
                                ' such as "9" alone throws, which ends the load under the step
                                ' "Version". Later records compare against this value, so its
                                ' position near the start of the file matters.
                                sViewInfo.Version = New Version(viewFields(2))
                            Case "SourceTables"
                                sSection = "Source Tables"
                                ' The raw table name is added whether or not a connection exists;
                                ' only the comma-joined table string depends on sCreateTableStmt.
                                sViewInfo.SourceTables.Add(viewFields(2))
                                If Not sCreateTableStmt Is Nothing Then
                                    ' Each source table is appended with a leading ", ". For
                                    ' example, "" then ", A" then ", B" gives ", A, B". The
                                    ' FromStatement line removes the leading separator later.
                                    sCreateTableStmt.StrTableName = sCreateTableStmt.StrTableName + ", " + viewFields(2)
                                End If
                                ' This reads sViewInfo.Version when the SourceTables line is met.
                                ' The Version line must therefore come before it. Only major
                                ' version 0 builds ReportTables from SourceTables lines; later
                                ' versions use ReportTable lines.
                                If sViewInfo.Version.Major = "0" Then
                                    Dim NewReportTable As New VDMTable
                                    NewReportTable.TableName = viewFields(2)
                                    SetVDMTablePrefix(NewReportTable)
                                    sViewInfo.ReportTables.Add(NewReportTable)
                                End If
                            Case "TableCount"
                                sSection = "Table Count"
                                sViewInfo.TableCount = viewFields(2)
                            Case "ReportFields"
                                sSection = "Report Fields"
                                Dim dgReportFieldHold As New ReportField
                                ' This record passes only the value part to Import, while the
                                ' ReportField record below passes the whole raw line to Read. The
                                ' two tags therefore store field data in different layouts, and
                                ' both add to the same ReportFields list.
                                dgReportFieldHold.Import(viewFields(2))
                                sViewInfo.ReportFields.Add(dgReportFieldHold)
                            Case "ReportField"
                                sSection = "Report Field"
                                Dim NewReportField As New ReportField
                                NewReportField.Read(CVArrayList(i))
                                sViewInfo.ReportFields.Add(NewReportField)
                            Case "Filter"
                                sSection = "Filter"
                                ' Legacy filter, sort and summary items are written straight into
                                ' the form's tree lists through VDMMain. Apart from the Summary
                                ' list, no copy is kept on the ViewInfo.
                                VDMMain.ReadLegacyFilterItem(viewFields(2))
                            Case "AdvancedFiltering"
                                sSection = "Advanced Filtering"
                                ' Line breaks are stored as "<br/>" because each record must fit
                                ' on one line. They are turned back into CRLF wherever multi-line
                                ' text is read.
                                VDMMain.txtFilterStatement.Text = viewFields(2).Replace("<br/>", vbCrLf)
                                ' The form text box and the ViewInfo receive the same converted
                                ' text, so both hold real line breaks instead of "<br/>".
                                sViewInfo.AdvancedFiltering = viewFields(2).Replace("<br/>", vbCrLf)
                            Case "AdvancedFilteringOption"
                                sSection = "Advanced Filtering Option"
                                sViewInfo.AdvancedFilteringOption = viewFields(2)
                                ' Only a true value changes the form: Implied AND is unchecked,
                                ' the statement box is brought to the front and advanced filtering
                                ' is checked. A false value leaves these controls as they were
                                ' before the load.
                                If sViewInfo.AdvancedFilteringOption Then
                                    VDMMain.ImpliedANDToolStripMenuItem.Checked = False
                                    VDMMain.txtFilterStatement.BringToFront()
                                    VDMMain.chkAdvFiltering.Checked = True
                                End If
                            Case "Sort"
                                sSection = "Sort"
                                VDMMain.ReadLegacySortItem(viewFields(2))
                            Case "LinkedTables"
                                sSection = "Linked Tables"
                                ' The legacy LinkedTables value is handed to AddLegacyTableInfo
                                ' together with the ViewInfo being built, and no step name other
                                ' than "Linked Tables" is recorded for it.
                                AddLegacyTableInfo(sViewInfo, viewFields(2))
                            Case "ReportTable"
                                sSection = "Report Table"
                                Dim NewReportTable As New VDMTable
                                NewReportTable.TableName = viewFields(2)
                                ' A ReportTable line needs at least nine parts (indexes 0 to 8)
                                ' for the name, alias, prefix and the Top, Left, Height and Width
                                ' layout values. A shorter line throws here and ends the load
                                ' under the step "Report Table".
                                NewReportTable.TableAlias = viewFields(3)
                                NewReportTable.TablePrefix = viewFields(4)
                                NewReportTable.Top = viewFields(5)
                                NewReportTable.Left = viewFields(6)
                                NewReportTable.Height = viewFields(7)
                                NewReportTable.Width = viewFields(8)
                                If sViewInfo.Version >= New Version("9.0.0.6") Then
                                    If viewFields.Count = 13 Then
                                        NewReportTable.Connection = viewFields(9)
                                        NewReportTable.CommandTable = viewFields(10)
                                        NewReportTable.CommandText = viewFields(11).Replace("<br/>", vbCrLf)
                                        NewReportTable.ReplaceFieldNames = viewFields(12)
                                    Else
                                        NewReportTable.CommandTable = viewFields(9)
                                        NewReportTable.CommandText = viewFields(10).Replace("<br/>", vbCrLf)
                                        NewReportTable.ReplaceFieldNames = viewFields(11)
                                    End If
                                ElseIf viewFields.Count = 10 Then
                                    NewReportTable.Connection = viewFields(9)
                                End If
                                sViewInfo.ReportTables.Add(NewReportTable)
                            Case "TableLink"
                                sSection = "Table Link"
                                Dim NewLink As New VDMTableLink
                                NewLink.SourceTable = viewFields(2)
                                NewLink.SourceField = viewFields(3)
                                NewLink.DestinationTable = viewFields(4)
                                NewLink.DestinationField = viewFields(5)
                                NewLink.Type = viewFields(6)
                                ' Index 7 is the eighth part, so a seven-part line such as
                                ' "!!TableLink!!A!!Id!!B!!AId!!Inner" gets the operand "AND".
                                NewLink.Operand = If(viewFields.Count > 7, viewFields(7), "AND")
                                ' The table is looked up by alias, so the ReportTable line for
                                ' that alias must come earlier in the file. VDMSourceTables holds
                                ' each table once, however many links start from it.
                                Dim SourceTable As VDMTable = ReturnVDMTableByAlias(sViewInfo, NewLink.SourceTable)
                                If sViewInfo.VDMSourceTables.Contains(SourceTable) = False Then
                                    sViewInfo.VDMSourceTables.Add(SourceTable)
                                End If
                                SourceTable.Links.Add(NewLink)
                            Case "GroupBy"
                                sSection = "Group By"
                                ' Each GroupBy value is also offered as an item in the first
                                ' option combo of both charts. A repeated GroupBy line adds the
                                ' value again to the ViewInfo list and to both combos.
                                sViewInfo.GroupBy.Add(viewFields(2))
                                VDMMain.cmbChartOption1.Properties.Items.Add(viewFields(2))
                                VDMMain.cmbChartOption1_2.Properties.Items.Add(viewFields(2))
                            Case "Summary"
                                sSection = "Summary"
                                ' Summary values are kept on the ViewInfo, written to the form's
                                ' summary tree as a legacy item, and offered in the second option
                                ' combo of both charts, in that order.
                                sViewInfo.Summary.Add(viewFields(2))
                                VDMMain.ReadLegacySummaryItem(viewFields(2))
                                VDMMain.cmbChartOption2.Properties.Items.Add(viewFields(2))
                                VDMMain.cmbChartOption2_2.Properties.Items.Add(viewFields(2))
                            Case "HideColumn"
                                sSection = "Hide Column"
                                ' Hidden detail and summary column names are only collected on the
                                ' ViewInfo here; no form control is updated by these two records.
                                sViewInfo.HiddenColumns.Add(viewFields(2))
                            Case "HideSummaryColumn"
                                sSection = "Hide Summary Column"
                                sViewInfo.HiddenSummaryColumns.Add(viewFields(2))
                            Case "FormattingViewSpecific"
                                sSection = "Formatting View Specific"
                                ' The value is stored back in the same "!!"-delimited form,
                                ' including the leading delimiter.
                                sViewInfo.FormattingViewSpecific.Add("!!" & viewFields(2) & "!!" & viewFields(3) & "!!" & viewFields(4))
                            Case "FRDesignerBridgitSettings"  'Reads an incoming JSON. Formatting may differ.
                                ' sSection is not updated here or in several VoV and parameter
                                ' cases. An error in these lines is reported under the previous
                                ' step name.
                                sViewInfo.FRDesignerBridgitSettings = BridgeitSettings.FromJsonPart(viewFields(2), BridgitChatType.FRDesigner)
                            Case "FromStatement"
                                sSection = "From Statement"
                                If sCreateTableStmt IsNot Nothing Then
                                    If sCreateTableStmt.StrTableName.StartsWith(", ") Then
                                        ' Mid is 1-based, so starting at 3 drops the leading ", ",
                                        ' turning ", A, B" into "A, B". A length beyond the end of
                                        ' the string is allowed.
                                        sCreateTableStmt.StrTableName = Mid(sCreateTableStmt.StrTableName, 3, sCreateTableStmt.StrTableName.Length)
                                    End If
                                End If
                            Case "CSGrouping"
                                sSection = "CSGrouping"
                                ' A text value is converted to Boolean here. "True"/"False" in any
                                ' case and numeric text are accepted. Any other text throws and
                                ' ends the load at this step. The same conversion happens in every
                                ' Checked = viewFields(2) line.
                                VDMMain.chkClientSideGrouping.Checked = viewFields(2)
                                ' Both branches set the ViewInfo flag and the status bar caption,
                                ' so the caption left over from the previous view is always
                                ' replaced once a CSGrouping record is read.
                                If viewFields(2) Then
                                    sViewInfo.CSGrouping = True
                                    VDMMain.tssClientSideGrouping.Caption = "CSG Enabled"
                                Else
                                    sViewInfo.CSGrouping = False
                                    VDMMain.tssClientSideGrouping.Caption = "CSG Disabled"
                                End If
                            Case "ReplaceNumericNulls"
                                ' This record leaves sSection unchanged. The text is converted
                                ' twice, once for the ViewInfo property and once for the check
                                ' box, and an error in either is reported under the previous step
                                ' name.
                                sViewInfo.ReplaceNumericNulls = viewFields(2)
                                VDMMain.chkReplaceNumericNulls.Checked = viewFields(2)
                            Case "CSSorting"
                                sSection = "CSSorting"
                                VDMMain.chkClientSideSorting.Checked = viewFields(2)
                                ' Mirrors CSGrouping. The sorting flag and the "CSS Enabled" or
                                ' "CSS Disabled" caption follow the same text-to-Boolean
                                ' conversion as the check box above it.
                                If viewFields(2) Then
                                    sViewInfo.CSSorting = True
                                    VDMMain.tssClientSideSorting.Caption = "CSS Enabled"
                                Else
                                    sViewInfo.CSSorting = False
                                    VDMMain.tssClientSideSorting.Caption = "CSS Disabled"
                                End If
                            Case "ChartType"
                                sSection = "Chart Type"
                                ' From here through the export records, each tag writes its value
                                ' first to a form control and then to the ViewInfo property of the
                                ' same name. If the control assignment throws, the ViewInfo
                                ' property for that record is not set and the load stops at that
                                ' step.
                                VDMMain.cmbChartType.Text = viewFields(2)
                                sViewInfo.ChartType = viewFields(2)
                            Case "GraphValueType"
                                sSection = "GraphValueType"
                                VDMMain.cmbGraphValueType.Text = viewFields(2)
                                sViewInfo.GraphValueType = viewFields(2)
                            Case "ChartOption1"
                                sSection = "ChartOption1"
                                ' The items of this combo come from GroupBy records, and the items
                                ' of the ChartOption2 combo come from Summary records. Only the
                                ' Text is set here; no item is added.
                                VDMMain.cmbChartOption1.Text = viewFields(2)
                                sViewInfo.ChartOption1 = viewFields(2)
                            Case "ChartOption2"
                                sSection = "ChartOption2"
                                VDMMain.cmbChartOption2.Text = viewFields(2)
                                sViewInfo.ChartOption2 = viewFields(2)
                            Case "ShowTrend"
                                sSection = "ShowTrend"
                                VDMMain.chkShowTrend.Checked = viewFields(2)
                                sViewInfo.ShowTrend = viewFields(2)
                            Case "ChartTitle"
                                sSection = "ChartTitle"
                                VDMMain.txtChartTitle.Text = viewFields(2)
                                sViewInfo.ChartTitle = viewFields(2)
                            Case "SortByY"
                                sSection = "SortByY"
                                VDMMain.chkSortByY.Checked = viewFields(2)
                                sViewInfo.SortByY = viewFields(2)
                            Case "ShowAvg"
                                sSection = "ShowAvg"
                                VDMMain.chkShowAvg.Checked = viewFields(2)
                                sViewInfo.ShowAvg = viewFields(2)
                            Case "Animate"
                                sSection = "Animate"
                                VDMMain.chkAnimate.Checked = viewFields(2)
                                sViewInfo.Animate = viewFields(2)
                            Case "SmartLabels"
                                sSection = "SmartLabels"
                                VDMMain.chkSmartLabels.Checked = viewFields(2)
                                sViewInfo.SmartLabels = viewFields(2)
                            Case "3D"
                                sSection = "3D"
                                VDMMain.chk3D.Checked = viewFields(2)
                                ' The ViewInfo member has a leading underscore because a Visual
                                ' Basic identifier cannot start with a digit, so the "3D" tag maps
                                ' to _3D, and "3D2" maps to _3D2 below.
                                sViewInfo._3D = viewFields(2)
                            Case "Chart1ShowLegend"
                                sSection = "Chart1ShowLegend"
                                VDMMain.chkChart1ShowLegend.Checked = viewFields(2)
                                sViewInfo.Chart1ShowLegend = viewFields(2)
                            Case "Chart1DateTime"
                                sSection = "Chart1DateTime"
                                VDMMain.chkChart1DateTime.Checked = viewFields(2)
                                sViewInfo.Chart1DateTime = viewFields(2)
                            Case "Chart1ML1"
                                sSection = "Chart1ML1"
                                VDMMain.txtChart1ML1.Text = viewFields(2)
                                sViewInfo.Chart1ML1 = viewFields(2)
                            Case "Chart1ML2"
                                sSection = "Chart1ML2"
                                VDMMain.txtChart1ML2.Text = viewFields(2)
                                sViewInfo.Chart1ML2 = viewFields(2)
                            Case "Chart1ML3"
                                sSection = "Chart1ML3"
                                VDMMain.txtChart1ML3.Text = viewFields(2)
                                sViewInfo.Chart1ML3 = viewFields(2)
                            Case "Chart1ML4"
                                sSection = "Chart1ML4"
                                VDMMain.txtChart1ML4.Text = viewFields(2)
                                sViewInfo.Chart1ML4 = viewFields(2)
                            Case "Chart1ML5"
                                sSection = "Chart1ML5"
                                VDMMain.txtChart1ML5.Text = viewFields(2)
                                sViewInfo.Chart1ML5 = viewFields(2)
                            Case "Chart1BollingerBands"
                                sSection = "Chart1BollingerBands"
                                VDMMain.chkChart1BollingerBands.Checked = viewFields(2)
                                sViewInfo.Chart1BollingerBands = viewFields(2)
                            ' The records ending in "2", or starting with Chart2, repeat the first
                            ' chart's settings for the second chart's controls, with the same
                            ' form-then-ViewInfo order.
                            Case "ChartType2"
                                sSection = "ChartType2"
                                VDMMain.cmbChartType2.Text = viewFields(2)
                                sViewInfo.ChartType2 = viewFields(2)
                            Case "GraphValueType2"
                                sSection = "GraphValueType2"
                                VDMMain.cmbGraphValueType2.Text = viewFields(2)
                                sViewInfo.GraphValueType2 = viewFields(2)
                            Case "ChartOption1_2"
                                sSection = "ChartOption1_2"
                                VDMMain.cmbChartOption1_2.Text = viewFields(2)
                                sViewInfo.ChartOption1_2 = viewFields(2)
                            Case "ChartOption2_2"
                                sSection = "ChartOption2_2"
                                VDMMain.cmbChartOption2_2.Text = viewFields(2)
                                sViewInfo.ChartOption2_2 = viewFields(2)
                            Case "ShowTrend2"
                                sSection = "ShowTrend2"
                                VDMMain.chkShowTrend2.Checked = viewFields(2)
                                sViewInfo.ShowTrend2 = viewFields(2)
                            Case "ChartTitle2"
                                sSection = "ChartTitle2"
                                VDMMain.txtChartTitle2.Text = viewFields(2)
                                sViewInfo.ChartTitle2 = viewFields(2)
                            Case "SortByY2"
                                sSection = "SortByY2"
                                VDMMain.chkSortByY2.Checked = viewFields(2)
                                sViewInfo.SortByY2 = viewFields(2)
                            Case "ShowAvg2"
                                sSection = "ShowAvg2"
                                VDMMain.chkShowAvg2.Checked = viewFields(2)
                                sViewInfo.ShowAvg2 = viewFields(2)
                            Case "Animate2"
                                sSection = "Animate2"
                                VDMMain.chkAnimate2.Checked = viewFields(2)
                                sViewInfo.Animate2 = viewFields(2)
                            Case "SmartLabels2"
                                sSection = "SmartLabels2"
                                VDMMain.chkSmartLabels2.Checked = viewFields(2)
                                sViewInfo.SmartLabels2 = viewFields(2)
                            Case "3D2"
                                sSection = "3D2"
                                VDMMain.chk3D2.Checked = viewFields(2)
                                sViewInfo._3D2 = viewFields(2)
                            Case "Chart2ShowLegend"
                                sSection = "Chart2ShowLegend"
                                VDMMain.chkChart2ShowLegend.Checked = viewFields(2)
                                sViewInfo.Chart2ShowLegend = viewFields(2)
                            Case "Chart2DateTime"
                                sSection = "Chart2DateTime"
                                VDMMain.chkChart2DateTime.Checked = viewFields(2)
                                sViewInfo.Chart2DateTime = viewFields(2)
                            Case "Chart2ML1"
                                sSection = "Chart2ML1"
                                VDMMain.txtChart2ML1.Text = viewFields(2)
                                sViewInfo.Chart2ML1 = viewFields(2)
                            Case "Chart2ML2"
                                sSection = "Chart2ML2"
                                VDMMain.txtChart2ML2.Text = viewFields(2)
                                sViewInfo.Chart2ML2 = viewFields(2)
                            Case "Chart2ML3"
                                sSection = "Chart2ML3"
                                VDMMain.txtChart2ML3.Text = viewFields(2)
                                sViewInfo.Chart2ML3 = viewFields(2)
                            Case "Chart2ML4"
                                sSection = "Chart2ML4"
                                VDMMain.txtChart2ML4.Text = viewFields(2)
                                sViewInfo.Chart2ML4 = viewFields(2)
                            Case "Chart2ML5"
                                sSection = "Chart2ML5"
                                VDMMain.txtChart2ML5.Text = viewFields(2)
                                sViewInfo.Chart2ML5 = viewFields(2)
                            Case "Chart2BollingerBands"
                                sSection = "Chart2BollingerBands"
                                VDMMain.chkChart2BollingerBands.Checked = viewFields(2)
                                sViewInfo.Chart2BollingerBands = viewFields(2)
                            Case "ExportTitle"
                                sSection = "ExportTitle"
                                ' The export title, sub-titles, image path, image position and
                                ' size, title location and first row are stored as text. Each goes
                                ' to a text box and to the matching ViewInfo property.
                                VDMMain.txtExportTitle.Text = viewFields(2)
                                sViewInfo.ExportTitle = viewFields(2)
                            Case "ExportSubTitle1"
                                sSection = "ExportSubTitle1"
                                VDMMain.txtExportSubTitle1.Text = viewFields(2)
                                sViewInfo.ExportSubTitle1 = viewFields(2)
                            Case "ExportSubTitle2"
                                sSection = "ExportSubTitle2"
                                VDMMain.txtExportSubTitle2.Text = viewFields(2)
                                sViewInfo.ExportSubTitle2 = viewFields(2)
                            Case "ExportImage"
                                sSection = "ExportImage"
                                VDMMain.txtExportImage.Text = viewFields(2)
                                sViewInfo.ExportImage = viewFields(2)
                            Case "ExportImageXAxis"
                                sSection = "ExportImageXAxis"
                                VDMMain.txtExportImageXAxis.Text = viewFields(2)
                                sViewInfo.ExportImageXAxis = viewFields(2)
                            Case "ExportImageYAxis"
                                sSection = "ExportImageYAxis"
                                VDMMain.txtExportImageYAxis.Text = viewFields(2)
                                sViewInfo.ExportImageYAxis = viewFields(2)
                            Case "ExportImageHeight"
                                sSection = "ExportImageHeight"
                                VDMMain.txtExportImageHeight.Text = viewFields(2)
                                sViewInfo.ExportImageHeight = viewFields(2)
                            Case "ExportImageWidth"
                                sSection = "ExportImageWidth"
                                VDMMain.txtExportImageWidth.Text = viewFields(2)
                                sViewInfo.ExportImageWidth = viewFields(2)
                            Case "ExportTitleLocation"
                                sSection = "ExportTitleLocation"
                                VDMMain.txtExportTitleLocation.Text = viewFields(2)
                                sViewInfo.ExportTitleLocation = viewFields(2)
                            Case "ExportFirstRow"
                                sSection = "ExportFirstRow"
                                VDMMain.txtExportFirstRow.Text = viewFields(2)
                                sViewInfo.ExportFirstRow = viewFields(2)
                            Case "ExportAlternateRowColor"
                                sSection = "ExportAlternateRowColor"
                                ' The form control for ExportAlternateRowColor is
                                ' chkAlternateRowColor, without the Export prefix, and its value
                                ' goes through the same text-to-Boolean conversion as the other
                                ' check boxes.
                                VDMMain.chkAlternateRowColor.Checked = viewFields(2)
                                sViewInfo.ExportAlternateRowColor = viewFields(2)
                            Case "CityLocation"
                                sSection = "CityLocation"
                                ' The map settings go to VDMMapProperty instead of VDMMain, and
                                ' the same value is mirrored on the ViewInfo.
                                VDMMapProperty.CityLocation = viewFields(2)
                                sViewInfo.CityLocation = viewFields(2)
                            Case "ShowDetail"
                                sSection = "ShowDetail"
                                VDMMapProperty.ShowDetail = viewFields(2)
                                sViewInfo.ShowDetail = viewFields(2)
                            Case "StateLocation"
                                sSection = "StateLocation"
                                VDMMapProperty.StateLocation = viewFields(2)
                                sViewInfo.StateLocation = viewFields(2)
                            Case "Value"
                                sSection = "Value"
                                VDMMapProperty.Value = viewFields(2)
                                sViewInfo.Value = viewFields(2)
                            Case "AdvancedDetails"
                                sSection = "AdvancedDetails"
                                ' AppendText adds to the editor's existing text.
                                ' sViewInfo.AdvancedDetails keeps only the value from the last
                                ' such line.
                                VDMMain.txtSQLAdvancedDetails.Document.AppendText(viewFields(2).Replace("<br/>", vbCrLf))
                                sViewInfo.AdvancedDetails = viewFields(2).Replace("<br/>", vbCrLf)
                            Case "UseAdvancedQuery"
                                sSection = "UseAdvancedQuery"
                                ' The comparison ignores case, so "true" also selects the advanced
                                ' branch. Any other text, including "1", selects Standard search
                                ' and hides the status bar item that signals an advanced query.
                                If viewFields(2) = "True" Then
                                    VDMMain.chkUseAdvancedQuery.Checked = True
                                    sViewInfo.UseAdvancedQuery = True
                                    VDMMain.SearchType = "Advanced"
                                    VDMMain.txtAdvancedQueryEnabled.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
                                Else
                                    VDMMain.chkUseAdvancedQuery.Checked = False
                                    sViewInfo.UseAdvancedQuery = False
                                    VDMMain.SearchType = "Standard"
                                    VDMMain.txtAdvancedQueryEnabled.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                                End If
                            Case "AutoDetectACEDataTypes"
                                sSection = "AutoDetectACEDataTypes"
                                ' Unlike the Checked = viewFields(2) assignments, this comparison
                                ' never throws. Any text other than "True" in any case gives
                                ' False.
                                sViewInfo.AutoDetectAceDataTypes = If(viewFields(2) = "True", True, False)
                                ' Only this check box is tested for Nothing before it is used; the
                                ' ViewInfo value is set first, so it is kept even when the control
                                ' does not exist.
                                If VDMMain.ChkAutoDetectAceDataTypes IsNot Nothing Then
                                    VDMMain.ChkAutoDetectAceDataTypes.Checked = sViewInfo.AutoDetectAceDataTypes
                                End If
                            Case "VDMNotes"
                                sSection = "VDMNotes"
                                ' Notes are stored with "<br/>" turned back into CRLF, both in the
                                ' notes text box and on the ViewInfo.
                                VDMMain.TxtNotes.Text = viewFields(2).Replace("<br/>", vbCrLf)
                                sViewInfo.VDMNotes = viewFields(2).Replace("<br/>", vbCrLf)
                            Case "SummaryOnlyView"
                                sSection = "SummaryOnlyView"
                                sViewInfo.SummaryOnlyView = viewFields(2)
                                If sViewInfo.SummaryOnlyView = True Then
                                    ' This runs the menu item's click handler rather than setting
                                    ' a property directly.
                                    VDMMain.SummaryOnlyViewToolStripMenuItem.PerformClick()
                                End If
                            Case "SelectDistinct"
                                sSection = "SelectDistinct"
                                ' The property takes the raw text, while the check box follows an
                                ' exact "True" match (case ignored). Any other text therefore
                                ' leaves the box unchecked.
                                sViewInfo.SelectDistinct = viewFields(2)
                                If viewFields(2) = "True" Then
                                    VDMMain.chkSelectDistinct.Checked = True
                                Else
                                    VDMMain.chkSelectDistinct.Checked = False
                                End If
                            Case "DateGroupingOptions"
                                sSection = "DateGroupingOptions"
                                sViewInfo.DateGroupingOptions = viewFields(2)
                                ' Month maps to "Month/Year", while Year and Decile keep their
                                ' names. Any other value leaves strGroupType empty.
                                Select Case sViewInfo.DateGroupingOptions
                                    Case "Month"
                                        strGroupType = "Month/Year"
                                    Case "Year"
                                        strGroupType = "Year"
                                    Case "Decile"
                                        strGroupType = "Decile"
                                End Select
                            Case "DateGroupingIndex"
                                sSection = "DateGroupingIndex"
                                ' The index is only stored here. It is used after the loop, when
                                ' PopulateGroups receives it together with the group type.
                                sViewInfo.DateGroupingIndex = viewFields(2)
                            Case "INORDER"
                                sSection = "INORDER"
                                ' The value is converted for the property and again for the check
                                ' box, in that order.
                                sViewInfo.INORDER = viewFields(2)
                                VDMMain.chkINORDER.Checked = viewFields(2)
                            Case "StartDVGDetails"
                                sSection = "StartDVGDetails"
                                ' Every block section follows the same rule. It steps past the
                                ' start line, then joins the lines with no separator until it
                                ' reaches its end marker. If the end marker is missing, Item(i)
                                ' runs past the list and throws. The outer Catch handles that, and
                                ' the whole load stops at this step.
                                i = i + 1
                                ' A new stream replaces any previous one, so if the file holds two
                                ' DVGDetails blocks, the ViewInfo keeps the last and the form has
                                ' the apply routine run once per block.
                                sViewInfo.DVGDetails = New MemoryStream()
                                Dim encoding As UTF8Encoding = New UTF8Encoding()
                                Dim ln As String = ""
                                ' The end marker must fill the whole line. A marker with extra
                                ' spaces or text does not stop the loop, and reading then
                                ' continues into the following lines.
                                While (Not (CVArrayList.Item(i) = "!!EndDVGDetails!!"))
                                    ln = ln & CVArrayList.Item(i)
                                    i = i + 1
                                End While
                                ' The block's lines are joined without line breaks before
                                ' encoding. For example, "<a>" and "</a>" become "<a></a>", so the
                                ' content must not rely on breaks between lines.
                                Dim b As Byte() = encoding.GetBytes(ln)
                                sViewInfo.DVGDetails.Write(b, 0, b.Length)
                                ' Each stream is rewound after writing, so the consumer reads from
                                ' the start.
                                sViewInfo.DVGDetails.Position = 0
                                ' The apply routine receives the whole ViewInfo and reads the
                                ' rewound DVGDetails stream from it.
                                VDMMain.ApplyDetailMemStream(sViewInfo)
                            Case "StartDVGDetailsAlternate"
                                sSection = "StartDVGDetailsAlternate"
                                i = i + 1
                                ' Unlike DVGDetails, each alternate block creates its own
                                ' AlternateDVG and adds it to a list, so several alternate detail
                                ' blocks all accumulate.
                                Dim altDVG As New AlternateDVG()
                                Dim encoding As UTF8Encoding = New UTF8Encoding()
                                Dim ln As String = ""
                                While (Not (CVArrayList.Item(i) = "!!EndDVGDetailsAlternate!!"))
                                    ln = ln & CVArrayList.Item(i)
                                    i = i + 1
                                End While
                                Dim b As Byte() = encoding.GetBytes(ln)
                                altDVG.MemStream.Write(b, 0, b.Length)
                                altDVG.MemStream.Position = 0
                                sViewInfo.AlternateDetails.Add(altDVG)
                            ' Alternate summary blocks follow the same pattern and collect into
                            ' AlternateSummary. They are only stored; no form routine is run for
                            ' them here.
                            Case "StartDVGSummaryAlternate"
                                sSection = "StartDVGSummaryAlternate"
                                i = i + 1
                                Dim altDVG As New AlternateDVG()
                                Dim encoding As UTF8Encoding = New UTF8Encoding()
                                Dim ln As String = ""
                                While (Not (CVArrayList.Item(i) = "!!EndDVGSummaryAlternate!!"))
                                    ln = ln & CVArrayList.Item(i)
                                    i = i + 1
                                End While
                                Dim b As Byte() = encoding.GetBytes(ln)
                                altDVG.MemStream.Write(b, 0, b.Length)
                                altDVG.MemStream.Position = 0
                                sViewInfo.AlternateSummary.Add(altDVG)
                            Case "StartFilterInfo"
                                sSection = "StartFilterInfo"
                                i = i + 1
                                sViewInfo.FilterInfo = New MemoryStream()
                                Dim encoding As UTF8Encoding = New UTF8Encoding()
                                Dim ln As String = ""
                                While (Not (CVArrayList.Item(i) = "!!EndFilterInfo!!"))
                                    ln = ln & CVArrayList.Item(i)
                                    i = i + 1
                                End While
                                Dim b As Byte() = encoding.GetBytes(ln)
                                sViewInfo.FilterInfo.Write(b, 0, b.Length)
                                sViewInfo.FilterInfo.Position = 0
                                ' A block with no lines writes zero bytes, and a new MemoryStream
                                ' then still has Capacity 0. In that case the import is skipped
                                ' and the tree list stays as it was cleared at the start.
                                If sViewInfo.FilterInfo.Capacity > 0 Then
                                    VDMMain.TLFilter.ImportFromXml(sViewInfo.FilterInfo)
                                End If
                            Case "StartGroupInfo"
                                sSection = "StartGroupInfo"
                                i = i + 1
                                sViewInfo.GroupInfo = New MemoryStream()
                                Dim encoding As UTF8Encoding = New UTF8Encoding()
                                Dim ln As String = ""
                                While (Not (CVArrayList.Item(i) = "!!EndGroupInfo!!"))
                                    ln = ln & CVArrayList.Item(i)
                                    i = i + 1
                                End While
                                Dim b As Byte() = encoding.GetBytes(ln)
                                sViewInfo.GroupInfo.Write(b, 0, b.Length)
                                sViewInfo.GroupInfo.Position = 0
                                If sViewInfo.GroupInfo.Capacity > 0 Then
                                    ' As with filters, an empty group block skips the import, and
                                    ' the grouping tree stays empty after the clearing at the
                                    ' start.
                                    VDMMain.TLGrouping.ImportFromXml(sViewInfo.GroupInfo)
                                End If
                            Case "StartSummaryInfo"
                                sSection = "StartSummaryInfo"
                                i = i + 1
                                sViewInfo.SummaryInfo = New MemoryStream()
                                Dim encoding As UTF8Encoding = New UTF8Encoding()
                                Dim ln As String = ""
                                While (Not (CVArrayList.Item(i) = "!!EndSummaryInfo!!"))
                                    ln = ln & CVArrayList.Item(i)
                                    i = i + 1
                                End While
                                Dim b As Byte() = encoding.GetBytes(ln)
                                sViewInfo.SummaryInfo.Write(b, 0, b.Length)
                                sViewInfo.SummaryInfo.Position = 0
                                If sViewInfo.SummaryInfo.Capacity > 0 Then
                                    ' The summary tree gets its nodes from this XML import and
                                    ' also from any legacy Summary records. Both write into the
                                    ' same cleared tree list.
                                    VDMMain.TLSummary.ImportFromXml(sViewInfo.SummaryInfo)
                                End If
                            Case "StartSortingInfo"
                                sSection = "StartSortingInfo"
                                i = i + 1
                                sViewInfo.SortingInfo = New MemoryStream()
                                Dim encoding As UTF8Encoding = New UTF8Encoding()
                                Dim ln As String = ""
                                While (Not (CVArrayList.Item(i) = "!!EndSortingInfo!!"))
                                    ln = ln & CVArrayList.Item(i)
                                    i = i + 1
                                End While
                                Dim b As Byte() = encoding.GetBytes(ln)
                                sViewInfo.SortingInfo.Write(b, 0, b.Length)
                                sViewInfo.SortingInfo.Position = 0
                                If sViewInfo.SortingInfo.Capacity > 0 Then
                                    ' Sorting XML is imported into the sorting tree under the same
                                    ' empty-block rule as filters and groups.
                                    VDMMain.TLSorting.ImportFromXml(sViewInfo.SortingInfo)
                                End If
                            Case "StartTableInfo"
                                sSection = "StartTableInfo"
                                i = i + 1
                                sViewInfo.TableInfo = New MemoryStream()
                                Dim encoding As UTF8Encoding = New UTF8Encoding()
                                Dim ln As String = ""
                                While (Not (CVArrayList.Item(i) = "!!EndTableInfo!!"))
                                    ln = ln & CVArrayList.Item(i)
                                    i = i + 1
                                End While
                                Dim b As Byte() = encoding.GetBytes(ln)
                                sViewInfo.TableInfo.Write(b, 0, b.Length)
                                ' The stream is rewound so that ReadXml below starts at the first
                                ' byte.
                                sViewInfo.TableInfo.Position = 0
                                ' All TableInfo blocks are read into the same DataSet.
                                ds.ReadXml(sViewInfo.TableInfo)
                            Case "StartDVGSummary"
                                sSection = "StartDVGSummary"
                                i = i + 1
                                ' The summary layout stream is handled like DVGDetails: replaced
                                ' on each block, rewound, then applied through the form with the
                                ' whole ViewInfo.
                                sViewInfo.DVGSummary = New MemoryStream()
                                Dim encoding As UTF8Encoding = New UTF8Encoding()
                                Dim ln As String = ""
                                While (Not (CVArrayList.Item(i) = "!!EndDVGSummary!!"))
                                    ln = ln & CVArrayList.Item(i)
                                    i = i + 1
                                End While
                                Dim b As Byte() = encoding.GetBytes(ln)
                                sViewInfo.DVGSummary.Write(b, 0, b.Length)
                                sViewInfo.DVGSummary.Position = 0
                                ' The flag is set before the summary stream is applied.
                                RestoreSummaryGridLayout = True
                                VDMMain.ApplySummaryMemStream(sViewInfo)
                            Case "StartChartInfo"
                                sSection = "StartChartInfo"
                                i = i + 1
                                ' The chart layout stream is only stored and applied. Nothing else
                                ' in this load reads ChartInfo again.
                                sViewInfo.ChartInfo = New MemoryStream()
                                Dim encoding As UTF8Encoding = New UTF8Encoding()
                                Dim ln As String = ""
                                While (Not (CVArrayList.Item(i) = "!!EndChartInfo!!"))
                                    ln = ln & CVArrayList.Item(i)
                                    i = i + 1
                                End While
                                Dim b As Byte() = encoding.GetBytes(ln)
                                sViewInfo.ChartInfo.Write(b, 0, b.Length)
                                sViewInfo.ChartInfo.Position = 0
                                ' Any failure while loading the chart layout is ignored. The chart
                                ' keeps its previous state and the view load continues.
                                Try
                                    If Not sViewInfo.ChartInfo Is Nothing Then
                                        Try
                                            VDMMain.ChartControl1.LoadFromStream(sViewInfo.ChartInfo)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                Catch ex As Exception

                                End Try
                            Case "Parameter"
                                sSection = "Parameter"
                                Dim NewParameter As New ViewParameter
                                ' A Parameter line needs at least 13 parts for the fixed fields
                                ' read here and below (indexes 2 to 12). A shorter line throws,
                                ' and the load stops under the step "Parameter".
                                NewParameter.Name = viewFields(2)
                                NewParameter.Type = viewFields(3)
                                NewParameter.Dynamic = viewFields(4)
                                NewParameter.DefaultValue = viewFields(5).Replace("<br/>", vbCrLf)
                                ' Parameter records grew over time. Trailing fields are read only
                                ' when the line is long enough. When a field is absent it takes a
                                ' default: an empty string, or False.
                                NewParameter.DefaultQueryValue = If(viewFields.Count > 25, viewFields(25), "")
                                ' For the flag fields the default is False; for the text fields it
                                ' is an empty string. The multi-line text fields convert "<br/>"
                                ' to CRLF only when the field is present.
                                NewParameter.ResetOnSearch = If(viewFields.Count > 26, viewFields(26), False)
                                NewParameter.DynamicDefaultValue = If(viewFields.Count > 27, viewFields(27), False)
                                NewParameter.EnabledByExpression = If(viewFields.Count > 28, viewFields(28).Replace("<br/>", vbCrLf), "")
                                NewParameter.RestrictList = If(viewFields.Count > 29, viewFields(29), False)
                                NewParameter.QueryOverride_Enabled = If(viewFields.Count > 30, viewFields(30), False)
                                NewParameter.QueryOverride_Dynamic = If(viewFields.Count > 31, viewFields(31), False)
                                NewParameter.QueryOverride_Value = If(viewFields.Count > 32, viewFields(32).Replace("<br/>", vbCrLf), "")
                                NewParameter.QueryOverride_ParameterOverride = If(viewFields.Count > 33, viewFields(33).Replace("<br/>", vbCrLf), "")
                                NewParameter.QueryOverride_ParameterOverrideValue = If(viewFields.Count > 34, viewFields(34).Replace("<br/>", vbCrLf), "")
                                NewParameter.UseQueryDefaultValueForScheduling = If(viewFields.Count > 35, viewFields(35), False)
                                ' The value list is comma-separated, and each entry is
                                ' "value||description". An entry without "||" gets an empty
                                ' description. For example, "A||Alpha,B" gives (A, Alpha) and (B,
                                ' "").
                                Dim ParameterValue() As String = Split(viewFields(6), ",")
                                ' VB Split on an empty string returns one empty element, so an
                                ' empty value list still adds one ParameterValue with an empty
                                ' Value and an empty Description.
                                For m = 0 To ParameterValue.Count - 1
                                    ' Only the first two parts are used, so "A||Alpha||X" gives
                                    ' Value "A" and Description "Alpha". A comma inside a value or
                                    ' description starts a new entry.
                                    Dim x() As String = Split(ParameterValue(m), "||")
                                    If x.Count > 1 Then
                                        Dim NewParameterValue As New ParameterValue
                                        NewParameterValue.Value = x(0)
                                        NewParameterValue.Description = x(1)
                                        NewParameter.ValueList.Add(NewParameterValue)
                                    Else
                                        Dim NewParameterValue As New ParameterValue
                                        NewParameterValue.Value = ParameterValue(m)
                                        NewParameterValue.Description = ""
                                        NewParameter.ValueList.Add(NewParameterValue)
                                    End If
                                Next
                                ' The dynamic query keeps its line breaks through the same "<br/>"
                                ' conversion as the other multi-line fields.
                                NewParameter.DynamicQuery = viewFields(7).Replace("<br/>", vbCrLf)
                                NewParameter.DataType = viewFields(8)
                                NewParameter.ObjectIdentifier = viewFields(9)
                                NewParameter.Description = viewFields(10)
                                NewParameter.PromptPage = viewFields(11)
                                NewParameter.Order = viewFields(12)
                                ' The older optional fields come in tiers, each needing a longer
                                ' line: Enabled and VariableFilter, then the SQL suppression
                                ' fields, then Required, then EnabledByParameter and
                                ' ParameterValue, then DialogType, then the date/time formats.
                                If viewFields.Count >= 14 Then
                                    ' The fields in these tiers are read only when the line is
                                    ' long enough; otherwise the ViewParameter keeps whatever
                                    ' values it had when it was created.
                                    NewParameter.Enabled = viewFields(13)
                                    NewParameter.VariableFilter = viewFields(14)
                                    If viewFields.Count >= 17 Then
                                        NewParameter.AllowSuppressSQL = viewFields(15)
                                        NewParameter.SQLStatement = viewFields(16)
                                        NewParameter.SuppressValue = viewFields(17)
                                        If viewFields.Count >= 19 Then
                                            NewParameter.Required = viewFields(18)
                                            If viewFields.Count >= 20 Then
                                                NewParameter.EnabledByParameter = viewFields(19)
                                                NewParameter.ParameterValue = viewFields(20)
                                                If viewFields.Count > 21 Then
                                                    NewParameter.DialogType = viewFields(21)
                                                    If viewFields.Count >= 25 Then
                                                        NewParameter.DateTimePickerType = viewFields(22)
                                                        NewParameter.DateFormat = viewFields(23)
                                                        NewParameter.TimeFormat = viewFields(24)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                ' Parameters are added in the order their lines appear; the Order
                                ' value read above is stored but not used for sorting here.
                                sViewInfo.Parameters.Add(NewParameter)
                            Case "ParameterValue"
                                ' The value is kept in its "name!!value" form.
                                sViewInfo.SavedParameters.Add(viewFields(2) & "!!" & viewFields(3))
                            Case "VariableFilter"
                                sSection = "VariableFilter"
                                Dim NewVariableFilter As New VDMVariableFilter
                                ' The name is at index 2 and the statement at index 3, so a
                                ' variable filter line needs at least four parts.
                                NewVariableFilter.Name = viewFields(2)
                                NewVariableFilter.Statement = viewFields(3).Replace("<br/>", vbCrLf)
                                sViewInfo.VariableFilters.Add(NewVariableFilter)
                                ' The name is appended to the form's list box in file order,
                                ' alongside the full object kept on the ViewInfo.
                                VDMMain.lstVariableFilters.Items.Add(NewVariableFilter.Name)
                            Case "NumberOfParameterPages"
                                sSection = "NumberOfParameterPages"
                                sViewInfo.NumberOfParameterPages = viewFields(2)
                                ' The text box shows the ViewInfo property after it has been
                                ' assigned, not the raw text from the line.
                                VDMMain.txtNumberOfParameterPages.Text = sViewInfo.NumberOfParameterPages
                            Case "StartPivotInfo"
                                sSection = "StartPivotInfo"
                                i = i + 1
                                sViewInfo.PivotInfo = New MemoryStream()
                                Dim encoding As UTF8Encoding = New UTF8Encoding()
                                Dim ln As String = ""
                                While (Not (CVArrayList.Item(i) = "!!EndPivotInfo!!"))
                                    ln = ln & CVArrayList.Item(i)
                                    i = i + 1
                                End While
                                Dim b As Byte() = encoding.GetBytes(ln)
                                sViewInfo.PivotInfo.Write(b, 0, b.Length)
                                sViewInfo.PivotInfo.Position = 0
                                ' The pivot layout is applied through the form routine with the
                                ' whole ViewInfo, right after the stream is rewound.
                                VDMMain.ApplyPivotMemStream(sViewInfo)
                            Case "StartDetailData"
                                sSection = "StartDetailData"
                                i = i + 1
                                ' Split on "." cuts at the first dot anywhere in FileName,
                                ' including in a folder name. For example, "C:\My.Views\Sales.vdm"
                                ' gives the stem "C:\My".
                                Dim Temp As String() = Split(FileName, ".")
                                ' The temporary file is named from FileName up to its first dot,
                                ' plus a timestamp. "hh" is the 12-hour hour, and "%m%s" are
                                ' minute and second without padding. For example,
                                ' "Views\Sales.vdm" at 2:05:09 gives "Views\Sales" + date +
                                ' "_0259.xml".
                                Dim strFileName As String = Temp(0) & Date.Now.ToString("yyyyMMdd_hh%m%s") & ".xml"
                                Dim sw As StreamWriter
                                ' StreamWriter with only a path creates the file, or overwrites an
                                ' existing one, and writes UTF-8.
                                sw = New StreamWriter(strFileName)
                                While Not CVArrayList(i) = "!!EndDetailData!!"
                                    ' Unlike the other blocks, these lines keep a line break each,
                                    ' so the XML is written back line by line.
                                    sw.Write(CVArrayList(i) & vbNewLine)
                                    i += 1
                                End While
                                HasSavedData = True
                                ' The writer is closed before ReadXml so that all text is flushed
                                ' and the file is free to be read and then deleted.
                                sw.Close()
                                ' The data is read back from the file and the file is then
                                ' deleted. HasSavedData is set before the read, so it stays True
                                ' even if ReadXml throws.
                                sViewInfo.SavedDetailData.ReadXml(strFileName)
                                ' Kill runs only after ReadXml returns. If ReadXml throws, the
                                ' temporary file stays on disk and the load ends under the step
                                ' "StartDetailData".
                                Kill(strFileName)
                            Case "StartSavedDataSet"
                                sSection = "StartSavedDataSet"
                                ' This receives the whole list and the current index of the start
                                ' marker.
                                sViewInfo.LoadedDataSet = ReadSavedDataSet(CVArrayList, i)
                                If Not sViewInfo.LoadedDataSet Is Nothing Then
                                    If sViewInfo.LoadedDataSet.Tables.Count > 0 Then
                                        ' Saved data counts only when the data set exists and has
                                        ' at least one table. A Nothing result or an empty data
                                        ' set leaves HasSavedData unchanged.
                                        HasSavedData = True
                                        ' Only the first table of the saved data set becomes
                                        ' SavedDetailData. Copy gives it a table separate from the
                                        ' one in LoadedDataSet.
                                        sViewInfo.SavedDetailData = sViewInfo.LoadedDataSet.Tables(0).Copy
                                    End If
                                End If
                            Case "StartFinishedReport"
                                sSection = "StartFinishedReport"
                                i = i + 1
                                ' A new list replaces any earlier finished report. Each block line
                                ' is stored as its own element, without joining.
                                sViewInfo.FinishedReport = New ArrayList
                                While Not (CVArrayList(i) = "!!EndFinishedReport!!")
                                    sViewInfo.FinishedReport.Add(CVArrayList(i))
                                    i += 1
                                End While

                                ' The list is replaced by whatever GetReportLinesAsXmlIfNeeded
                                ' returns for the raw lines.
                                sViewInfo.FinishedReport = GetReportLinesAsXmlIfNeeded(sViewInfo.FinishedReport)
                            Case "SubReportLink"
                                sSection = "SubReportLink"
                                ' The value must be "subreport|report". Without a "|", index 1
                                ' throws.
                                Dim SubReportLink As String() = Split(viewFields(2), "|")
                                Dim NewSubReportLink As New SubReportLink
                                NewSubReportLink.SubReport = SubReportLink(0)
                                ' Each link record adds one entry, so several links may point to
                                ' the same report.
                                NewSubReportLink.Report = SubReportLink(1)
                                sViewInfo.SubReportLinks.Add(NewSubReportLink)
                            Case "StartSubReport"
                                sSection = "StartSubReport"
                                i = i + 1
                                Dim SubReportHold As New FRSubReport
                                While Not (CVArrayList(i) = "!!EndSubReport!!")
                                    ' Each sub-report block gathers its own lines into a new
                                    ' FRSubReport, so several sub-report blocks each become a
                                    ' separate entry.
                                    SubReportHold.Report.Add(CVArrayList(i))
                                    i += 1
                                End While
                                SubReportHold.Report = GetReportLinesAsXmlIfNeeded(SubReportHold.Report)

                                ' The report is loaded only to read its sub-report name. The
                                ' stored lines are kept as they are.
                                Dim NewSubReport As XtraReport = LoadReportXtraReport(SubReportHold.Report)
                                SubReportHold.Name = GetFinishedReportSubReportName(NewSubReport)
                                ' Sub-reports are added in file order, each with the name taken
                                ' from its loaded report.
                                sViewInfo.SubReports.Add(SubReportHold)
                            Case "StartVisualizeData"
                                sSection = "StartVisualizeData"
                                i = i + 1
                                ' Visualization lines are stored raw, one element per line, and
                                ' nothing else is done with them here.
                                sViewInfo.Visualize = New ArrayList
                                While Not (CVArrayList(i) = "!!EndVisualizeData!!")
                                    sViewInfo.Visualize.Add(CVArrayList(i))
                                    i += 1
                                End While
                            Case "FinishedReportDataTable"
                                sSection = "FinishedReportDataTable"
                                ' The data table name is stored as text only; no control shows it.
                                sViewInfo.FinishedReportDatatable = viewFields(2)
                            Case "SummaryPivotTable"
                                sSection = "SummaryPivotTable"
                                sViewInfo.SummaryPivotTable = viewFields(2)
                                ' The value is stored on the ViewInfo and then drives the "use
                                ' summary data" check box through the same text-to-Boolean
                                ' conversion as the other check boxes.
                                VDMMain.chkUseSummaryData.Checked = viewFields(2)
                            Case "EmbedExpressions"
                                sSection = "EmbedExpressions"
                                ' Only "True" (case ignored) enables embedded expressions; any
                                ' other text unchecks the box and sets the flag to False.
                                If viewFields(2) = "True" Then
                                    VDMMain.chkEmbedExpressions.Checked = True
                                    sViewInfo.EmbedExpressions = True
                                Else
                                    VDMMain.chkEmbedExpressions.Checked = False
                                    sViewInfo.EmbedExpressions = False
                                End If
                            Case "Expression"
                                sSection = "Expression"
                                ' The expression is parsed again from the whole line with the tag
                                ' removed. Its indexes are therefore two lower than viewFields:
                                ' Name is at 0, DetailExpression at 1, SummaryExpression at 2,
                                ' Expression at 3 and DataType at 4.
                                Dim tmpExpression As String() = Split(CVArrayList(i).ToString.Replace("!!Expression!!", ""), "!!")
                                ' An expression line needs at least five parts after the tag. For
                                ' example, "!!Expression!!Total!!d!!s!!e!!Decimal" gives the name
                                ' "Total" and the data type "Decimal".
                                Dim NewExpression As New VDMExpression
                                NewExpression.Name = tmpExpression(0)
                                NewExpression.DetailExpression = tmpExpression(1)
                                NewExpression.SummaryExpression = tmpExpression(2)
                                NewExpression.Expression = tmpExpression(3)
                                NewExpression.DataType = tmpExpression(4)
                                sViewInfo.EmbededExpressions.Add(NewExpression)
                            Case "ExpandableGroups"
                                sSection = "ExpandableGroups"
                                If viewFields(2) = "True" Then
                                    sViewInfo.ExpandableGroups = True
                                    ' The ViewInfo flag and the Excel group check box are set
                                    ' together in both branches, so the previous view's check
                                    ' state is always replaced.
                                    VDMMain.chkExpandableExcelGroups.Checked = True
                                Else
                                    sViewInfo.ExpandableGroups = False
                                    VDMMain.chkExpandableExcelGroups.Checked = False
                                End If
                            Case "DefaultControl"
                                sSection = "DefaultControl"
                                sViewInfo.DefaultControl = viewFields(2)
                                ' SetDefaultControl receives the whole ViewInfo and runs right
                                ' after DefaultControl is assigned, so it sees the new value.
                                VDMMain.SetDefaultControl(sViewInfo)
                            ' ViewParameter lines are recognized and skipped.
                            Case "ViewParameter"
                            ' ViewConnection and the VoV records below leave sSection unchanged,
                            ' so errors in them are reported under the last named step.
                            Case "ViewConnection"
                                Dim strConnection As String = viewFields(2)
                                ' There are two stored formats. When CheckVoVVersion is true, the
                                ' value is "view-connection" and is stored joined with "||". For
                                ' example, "Sales-Main" is stored as "Sales||Main". Otherwise the
                                ' value is already "view||connection" and is stored as it stands.
                                If CheckVoVVersion(sViewInfo) Then
                                    Dim Section As String() = Split(strConnection, "-")
                                    ' Only the first two parts are used. For example, "A-B-C"
                                    ' gives the view "A" and the connection "B".
                                    strConnection = Section(1)
                                    ' A new profile is created for each line, so each entry in
                                    ' ViewConnections is its own object. View is set before
                                    ' GetConnectionProfile is called, and VoVConnection after it.
                                    VDMConnectionProfile = New ConnectionProfile
                                    VDMConnectionProfile.View = Section(0)
                                    VDMMain.GetConnectionProfile(strConnection)
                                    VDMConnectionProfile.VoVConnection = Section(0) & "||" & Section(1)
                                    sViewInfo.ViewConnectionList.Add(Section(0) & "||" & Section(1))
                                    sViewInfo.ViewConnections.Add(VDMConnectionProfile)
                                Else
                                    Dim Section As String() = Split(strConnection, "||")
                                    ' In this format the value needs "||". Section(1) holds the
                                    ' connection name, and the raw value is stored unchanged in
                                    ' ViewConnectionList and VoVConnection.
                                    strConnection = Section(1)
                                    VDMConnectionProfile = New ConnectionProfile
                                    VDMConnectionProfile.View = Section(0)
                                    VDMMain.GetConnectionProfile(strConnection)
                                    VDMConnectionProfile.VoVConnection = viewFields(2)
                                    sViewInfo.ViewConnectionList.Add(viewFields(2))
                                    sViewInfo.ViewConnections.Add(VDMConnectionProfile)
                                End If
                            Case "VoVGroupLevel"
                                ' The VoV settings are plain assignments, and later lines with the
                                ' same tag overwrite earlier ones.
                                sViewInfo.VoVGroupLevel = viewFields(2)
                            Case "VoVOption"
                                sViewInfo.VoVOption = viewFields(2)
                            Case "VoVJob"
                                VoVJobs.Add(viewFields(2))
                                ' Summary types are collected only if the VoVOption line came
                                ' earlier in the file and said "BuildDataSet". A job line with no
                                ' fourth part adds no summary type.
                                If sViewInfo.VoVOption = "BuildDataSet" And viewFields.Count > 3 Then
                                    VoVSummaryTypes.Add(viewFields(3))
                                End If
                            Case "VoVSummaryType"
                                sViewInfo.VoVSummaryType = viewFields(2)
                            Case "VoVConnection"
                                ' These four records fill the single VoVViewSettings object held
                                ' by the ViewInfo, while VoVUnionAll goes to VoVSettings.
                                sViewInfo.VoVViewSettings.Connection = viewFields(2)
                            Case "VoVType"
                                sViewInfo.VoVViewSettings.Type = viewFields(2)
                            Case "VoVViewPath"
                                sViewInfo.VoVViewSettings.ViewPath = viewFields(2)
                            Case "VoVViewName"
                                sViewInfo.VoVViewSettings.ViewName = viewFields(2)
                            Case "VoVUnionAll"
                                sViewInfo.VoVSettings.UnionAll = viewFields(2)
                            Case "ColumnOrder" 'VoV Reporting
                                ' Column order entries are collected in file order.
                                sViewInfo.VoVColumnOrder.Add(viewFields(2))
                            Case "FormulaFields" 'VoV Reporting
                                sViewInfo.FormulaFields.Add(viewFields(2))
                                ' Formula fields go both to the ViewInfo and to the report field
                                ' list box on the form.
                                VDMMain.lstReportFields.Items.Add(viewFields(2))
                            Case "GroupTotals"
                                ' Each entry is a two-item list: the comma-split field names, then
                                ' the fourth part of the line as given.
                                Dim str As String() = Split(viewFields(2), ",")
                                Dim lst As New ArrayList
                                lst.Add(str)
                                lst.Add(viewFields(3))
                                sViewInfo.GroupTotalsInfo.Add(lst)
                                ' Any GroupTotals record turns the GroupTotals flag on; nothing in
                                ' this load turns it off.
                                sViewInfo.GroupTotals = True
                            Case "StartVoVView"
                                sSection = "StartVoVView"
                                i += 1
                                ' Each VoV view block keeps its lines raw in its own list, which
                                ' is then added to VoVViews.
                                Dim hold As New ArrayList
                                While Not (CVArrayList(i) = "!!EndVoVView!!")
                                    hold.Add(CVArrayList(i))
                                    i += 1
                                End While
                                VoVViews.Add(hold)
                        End Select
                    End If
                Next
                ' From here on sSection names the post-processing stage, so a failure after the
                ' loop is logged as "Populate Tables" or "Populate Groups".
                sSection = "Populate Tables"
                ' The ds filled by the TableInfo block is applied only here, after every
                ' ReportTable and TableLink line has been read.
                PopulateTables(sViewInfo, ds)
                'Group By
                sSection = "Populate Groups"
                ' This runs after the loop, so the DateGroupingOptions and DateGroupingIndex lines
                ' take effect wherever they appear in the file.
                PopulateGroups(sViewInfo.GroupBy, strGroupType, sViewInfo.DateGroupingIndex)
                ' The group statement is built after PopulateGroups has rebuilt the grouping.
                ' VDMCSGroupedFieldsName is read only after this call.
                VDMMain.CreateGroupStatement()

                ' These are read after grouping has been rebuilt and are appended to the GroupBy
                ' list, which already holds the file's GroupBy lines. Only the last part of the
                ' dotted name is kept. For example, "T.Field" and "db.T.Field" both add "Field".
                ' Names with any other number of parts are ignored.
                For i = 0 To VDMCSGroupedFieldsName.Count - 1
                    'Split string by . delimiter
                    Dim strCSGroupFields() As String = Split(VDMCSGroupedFieldsName(i).Value, ".")

                    Select Case strCSGroupFields.Count
                        Case 2
                            sViewInfo.GroupBy.Add(strCSGroupFields(1))
                        Case 3
                            sViewInfo.GroupBy.Add(strCSGroupFields(2))
                    End Select
                Next

                ' The flag is cleared on the normal path here and also first thing in the Catch,
                ' so it is False whenever the Try ends.
                ProcessingVoVSingleView = False
                If Not sCreateTableStmt Is Nothing Then
                    ' The comma-joined table list built from the SourceTables lines is kept here.
                    LastTableNames = sCreateTableStmt.StrTableName
                End If
            Catch ex As Exception
                ' The flag is cleared before logging and the message box, so it is already False
                ' while the error is shown.
                ProcessingVoVSingleView = False
                ' On failure the step name is logged and shown, and the form is reset. The partly
                ' filled ViewInfo is still returned.
                WriteLog(ProcessID, RunInfo.View.ViewName, "Unable to load View. Step: " & sSection & ". " & ex.Message, False, "", "Error", 3188, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
                XtraMessageBox.Show("Unable to load View. Step: " & sSection & ". " & ex.Message, "Error")
                ' XtraMessageBox.Show is modal, so the form is reset only after the user closes
                ' the error message.
                VDMMain.ResetForm()
            End Try
        End If

        ' For an empty FileName the form is left untouched, and the returned ViewInfo has only
        ' ViewName set.
        Return sViewInfo
    End Function
#End Region

End Module
