' Rebuilds a ViewInfo from a saved view file, or from lines passed in, and pushes most of the
' stored settings into the main form's controls as it goes. LoadView first reduces its input to
' raw lines; .VDME and .VDMVE files are decrypted with a key and IV built from the company ID. It
' then walks the lines once, dispatching each on the key between its first two "!!" separators,
' and collects multi-line Start/End blocks into memory streams or line lists. After parsing it
' opens the connections the view names, loads nested view-of-views jobs, fills the table, field
' and group lists, and rebuilds the query statement. GlobalVars flags such as ViewOpening and
' ProcessingVoVSingleView bracket the run, and step1 names the stage reported if anything throws.
' Option Compare Text makes every = and <> on strings here case-insensitive, including the Select
' Case on keys and the end-marker tests.
Option Compare Text

Imports DevExpress.AIIntegration
Imports DevExpress.XtraEditors
Imports System.IO
Imports DevExpress.XtraCharts
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors.Controls
Imports System.Text
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraBars

Partial Module CustomView
    ''' <summary>
    ''' Returns the view object on every path, so callers tell success from failure by ViewOpenend,
    ''' which is set True only at the end of the Try and False in the handler. VoV marks a nested
    ''' load made for a view of views; it makes legacy Filter, Sort and Summary lines also export
    ''' their trees into the view's streams, and it skips field repopulation. ASForm skips most
    ''' writes to VDMMain controls. Lines, when given, replaces reading FileName, but only for
    ''' unencrypted files.
    ''' </summary>
    Public Function LoadView(ByVal FileName As String, ByVal VoV As Boolean, Optional ByVal ASForm As Boolean = False, Optional ByVal Lines As String() = Nothing) As ViewInfo
        Dim v As New ViewInfo With {.ViewName = FileName}

        ' Looked up once from the selected connection. Each SourceTables line extends its
        ' StrTableName, a FromStatement line trims it, and near the end it is copied to
        ' GlobalVars.LastTableNames. It may be Nothing, and every use below checks for that.
        Dim VDMConnection As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)

        '		Check for empty view file being passed in
        If FileName = "" Then
            ' An empty name is logged and the bare ViewInfo is returned before any global flag,
            ' form control or connection is touched.
            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Failed to open view file name was empty.", False, "", "Info", 14976, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            Return v
        End If

        WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Opening view: " & FileName, False, "", "Info", 14975, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)

        ' Recorded before parsing starts, so it names this file even when the load fails later.
        GlobalVars.LoadedView = FileName
        ' Shared cursor into VVDM. The main loop advances it by one per line, and every
        ' Start...End block handler also advances it past its own content, so a block's inner
        ' lines are not parsed again as separate keys.
        Dim i As Integer = 0
        ' Receives the table XML from a StartTableInfo block and is later passed to
        ' PopulateTables; CheckVersion can replace it with an empty DataSet first.
        Dim d As New DataSet
        ' Holds the name of the stage being worked on. The exception handler puts it into the
        ' logged and displayed error, so a failed load reports the key or phase that threw.
        Dim step1 As String = ""
        ' This is not the stored value but the label later handed to PopulateGroups: Month becomes
        ' Month/Year, Year and Decile pass through, and any other value leaves it empty.
        Dim DateGroupingOptions As String = ""
        ' VoVJobs, VoVSummaryType and VoVJobsInfo are filled in file order by VoVJob and
        ' StartVoVView lines and are matched by index after the loop. The Nth embedded view block
        ' is paired with the Nth job only when the two lists have equal length.
        Dim VoVJobs As New List(Of String)
        Dim VoVSummaryType As New List(Of String)
        Dim VoVJobsInfo As New List(Of ArrayList)
        ' Set when any EmbedCommandTables line is seen, whatever its value. If no such line
        ' appears, the embedded command tables checkbox is cleared near the end.
        Dim VoVEmbeddedCTs As Boolean = False
        Try
            Dim FileInfo As String()
            Dim Line As String
            Dim Values As String()
            Dim count As Integer
            step1 = "Parsing File"
            ' Every source is reduced to this list of raw lines, so the parser below does not
            ' depend on whether they came from a decrypted file, a plain file or the Lines
            ' argument.
            Dim VVDM As New ArrayList
            ' The extension is upper-cased before the test, so .vdme and .Vdmve are treated as
            ' encrypted too. For these files the Lines argument is ignored and the file is always
            ' decrypted from disk.
            If (System.IO.Path.GetExtension(FileName).ToUpper = ".VDME") Or (System.IO.Path.GetExtension(FileName).ToUpper = ".VDMVE") Then
                Dim EncryptFile As New FileEncrypt
                ' Key and IV are both derived from GlobalVars.VDMSettings.CompanyID, so a file
                ' saved under another company ID fails to decrypt. That failure surfaces as the
                ' padding message translated in the handler below.
                Dim Key = EncryptFile.CreateKey(GlobalVars.VDMSettings.CompanyID)
                Dim IV = EncryptFile.CreateIV(GlobalVars.VDMSettings.CompanyID)
                step1 = "Decrypting File"
                VVDM = EncryptFile.DecryptFile(FileName, Key, IV)
                ' Marks the session as holding an encrypted view and calls
                ' DisableContentsEncrypted on the main form before any line is parsed.
                GlobalVars.EncryptedView = True
                VDMMain.DisableContentsEncrypted()
                count = VVDM.Count
            Else
                ' A caller can supply lines already held in memory; the file is read from disk
                ' only when Lines is Nothing.
                If Lines Is Nothing Then
                    FileInfo = File.ReadAllLines(FileName)
                Else
                    FileInfo = Lines
                End If
                ' NativeViewParameterRecords.Normalize runs only on this plain-text path, so
                ' decrypted lines reach the parser without it.
                FileInfo = NativeViewParameterRecords.Normalize(FileInfo)
                ' count is fixed before parsing and stops the main loop. Block handlers index VVDM
                ' directly, so they are bounded only by their end markers.
                count = FileInfo.Length
                For Each Line In FileInfo
                    VVDM.Add(Line)
                Next
            End If


            ' Raised for the whole parse. It is cleared after the form population block or in the
            ' exception handler.
            ProcessingVoVSingleView = True
            ' Legacy Filter, Sort and Summary lines append to these trees and Start*Info blocks
            ' import into them, so they are emptied first to avoid mixing in the previous view's
            ' nodes. A form-less load leaves them untouched.
            If Not ASForm Then
                VDMMain.TLFilter.Nodes.Clear()
                VDMMain.TLGrouping.Nodes.Clear()
                VDMMain.TLSummary.Nodes.Clear()
                VDMMain.TLSorting.Nodes.Clear()
            End If
            GlobalVars.HasMasterDeskTable = False
            ' Stays True for the whole load; it is reset to False at the end of the Try or in the
            ' handler.
            GlobalVars.ViewOpening = True
            While i < count
                ' Each line has the form !!Key!!value!!value..., and splitting on !! gives an
                ' empty first element. The key therefore sits at index 1 and data starts at index
                ' 2: !!TableCount!!3 splits into "", "TableCount" and "3". CompareMethod.Text
                ' makes the separator match without regard to case.
                Values = Split(VVDM.Item(i), "!!", , CompareMethod.Text)
                ' Lines with fewer than three parts are skipped without error. A bare marker such
                ' as !!Something!! splits into three parts and does reach the Select Case.
                If Values.Count > 2 Then
                    ' A key with no matching Case does nothing, so lines this reader does not
                    ' recognise are passed over silently.
                    Select Case Values(1)
                        Case "Version"
                            step1 = "Version"
                            ' New Version needs two to four numeric parts, and malformed text
                            ' throws, ending the load at step Version. Later cases compare against
                            ' this value, so the Version line must come before SourceTables and
                            ' ReportTable lines for those checks to see the file's version.
                            v.Version = New Version(Values(2))

                        Case "SourceTables"
                            step1 = "Source Tables"
                            ' Each source table is appended to the connection's StrTableName with
                            ' a leading comma and space. Starting from an empty StrTableName,
                            ' Orders then Customers give ", Orders, Customers", which a later
                            ' FromStatement line trims.
                            v.SourceTables.Add(Values(2))
                            If VDMConnection IsNot Nothing Then
                                VDMConnection.StrTableName = VDMConnection.StrTableName & ", " & Values(2)
                            End If

                            ' When the version major is 0, the source table is also turned into a
                            ' ReportTable named after it, with its prefix filled by
                            ' SetVDMTablePrefix.
                            If v.Version.Major = CDbl("0") Then
                                Dim VDMTable As New VDMTable With {.TableName = Values(2)}
                                SetVDMTablePrefix(VDMTable)
                                v.ReportTables.Add(VDMTable)
                            End If

                        Case "TableCount"
                            step1 = "Table Count"
                            v.TableCount = CInt(Values(2))

                        Case "ReportFields"
                            step1 = "Report Fields"
                            Dim ReportField As New ReportField
                            ' ReportFields lines pass only their packed value to Import, while
                            ' ReportField lines hand the whole raw line to Read, so the two keys
                            ' use different layouts.
                            ReportField.Import(Values(2))
                            v.ReportFields.Add(ReportField)

                        Case "ReportField"
                            step1 = "Report Field"
                            Dim ReportField As New ReportField
                            ReportField.Read(VVDM.Item(i))
                            v.ReportFields.Add(ReportField)

                        Case "MDXMeasure"
                            step1 = "MDX Measure"
                            Dim Measure As New ViewMeasures
                            Measure.Name = Values(2)
                            ' Values(3) must be numeric; otherwise CInt throws and the load stops
                            ' at step MDX Measure.
                            Measure.Datatype = CInt(Values(3))
                            v.Measures.Add(Measure)

                        Case "MDSLinkedField"
                            step1 = "MDSLinkedField"
                            Dim ReportField As New ReportField
                            ReportField.Read(VVDM.Item(i))
                            v.MDSLinkedFields.Add(ReportField)

                        Case "Filter"
                            step1 = "Filter"
                            If Not ASForm Then
                                ' Each legacy Filter line adds to TLFilter. In a nested VoV load
                                ' the whole tree is re-exported after every such line, so
                                ' FilterInfo ends up holding the tree as of the last Filter line.
                                VDMMain.ReadLegacyFilterItem(Values(2))
                                If VoV = True Then
                                    v.FilterInfo = New MemoryStream
                                    VDMMain.TLFilter.ExportToXml(v.FilterInfo)
                                End If
                            End If

                        Case "AdvancedFiltering"
                            step1 = "Advanced Filtering"
                            ' The file stores line breaks as <br/>. They are turned back into
                            ' newlines both for the form control and for the view property.
                            If Not ASForm Then VDMMain.txtFilterStatement.Text = Values(2).Replace("<br/>", vbNewLine)
                            v.AdvancedFiltering = Values(2).Replace("<br/>", vbNewLine)

                        Case "AdvancedFilteringPost"
                            step1 = "Advanced Filtering Post"
                            If Not ASForm Then VDMMain.txtDataSetFilter.Text = Values(2).Replace("<br/>", vbNewLine)
                            v.AdvancedFilteringPost = Values(2).Replace("<br/>", vbNewLine)

                        Case "AdvancedFilteringOption"
                            step1 = "Advanced Filtering Option"
                            v.AdvancedFilteringOption = Values(2)
                            If Not ASForm Then
                                ' Comparing with True converts the stored text to Boolean. Only a
                                ' true value switches the form to the free-text filter statement;
                                ' a false value leaves the form as it is.
                                If v.AdvancedFilteringOption = True Then
                                    VDMMain.ImpliedANDToolStripMenuItem.Checked = False
                                    VDMMain.txtFilterStatement.BringToFront()
                                    VDMMain.chkAdvFiltering.Checked = True
                                End If
                            End If

                        Case "ManageMedOption"
                            step1 = "MMOption"
                            v.ManageMedOption = Values(2)
                            If Not ASForm Then
                                ' The three menu items act as one exclusive choice. A value other
                                ' than Selfpay, Insurance or Both (matched ignoring case) leaves
                                ' all three unchanged.
                                Select Case v.ManageMedOption
                                    Case "Selfpay"
                                        VDMMain.SelfpayToolStripMenuItem.Checked = True
                                        VDMMain.InsuranceToolStripMenuItem.Checked = False
                                        VDMMain.BothToolStripMenuItem.Checked = False

                                    Case "Insurance"
                                        VDMMain.SelfpayToolStripMenuItem.Checked = False
                                        VDMMain.InsuranceToolStripMenuItem.Checked = True
                                        VDMMain.BothToolStripMenuItem.Checked = False

                                    Case "Both"
                                        VDMMain.SelfpayToolStripMenuItem.Checked = False
                                        VDMMain.InsuranceToolStripMenuItem.Checked = False
                                        VDMMain.BothToolStripMenuItem.Checked = True

                                End Select
                            End If


                        Case "Sort"
                            step1 = "Sort"
                            If Not ASForm Then
                                ' Works like the Filter case: the legacy item goes into TLSorting,
                                ' and in a nested VoV load the tree is re-exported into
                                ' SortingInfo after each line.
                                VDMMain.ReadLegacySortItem(Values(2))
                                If VoV = True Then
                                    v.SortingInfo = New MemoryStream
                                    VDMMain.TLSorting.ExportToXml(v.SortingInfo)
                                End If
                            End If

                        Case "LinkedTables"
                            step1 = "Linked Tables"
                            ' The whole value is handed to AddLegacyTableInfo. This is separate
                            ' from the ReportTable and TableLink lines below, which build tables
                            ' and links field by field.
                            AddLegacyTableInfo(v, Values(2))

                        Case "ReportTable"
                            step1 = "Report Table"
                            ' Fields 2 to 8 are name, alias, prefix, then Top, Left, Height and
                            ' Width. For example !!ReportTable!!Orders!!O!!dbo!!10!!20!!120!!200
                            ' splits into 9 parts. The four position values go through CInt and
                            ' must be numeric.
                            Dim ReportTable As New VDMTable With {.TableName = Values(2), .TableAlias = Values(3), .TablePrefix = Values(4), .Top = CInt(Values(5)), .Left = CInt(Values(6)), .Height = CInt(Values(7)), .Width = CInt(Values(8))}
                            If v.Version >= New Version("9.0.0.6") Then
                                If Values.Count = 13 Then
                                    ReportTable.Connection = Values(9)
                                    ReportTable.CommandTable = Values(10)
                                    ReportTable.CommandText = Values(11).Replace("<br/>", vbNewLine)
                                    ReportTable.ReplaceFieldNames = Values(12)
                                Else
                                    ReportTable.CommandTable = Values(9)
                                    ReportTable.CommandText = Values(10).Replace("<br/>", vbNewLine)
                                    ReportTable.ReplaceFieldNames = Values(11)
                                End If
                            Else
                                If Values.Count = 10 Then
                                    ReportTable.Connection = Values(9)
                                End If
                            End If
                            v.ReportTables.Add(ReportTable)

                        Case "TableLink"
                            step1 = "Table Link"
                            ' A missing eighth field defaults the operand to AND, so a 7-part line
                            ' such as !!TableLink!!O!!ID!!C!!OrderID!!Inner links with AND.
                            Dim TableLink As New VDMTableLink With {.SourceTable = Values(2), .SourceField = Values(3), .DestinationTable = Values(4), .DestinationField = Values(5), .Type = Values(6), .Operand = If(Values.Count > 7, Values(7), "AND")}
                            ' The source table is looked up by alias in v, whose tables fill in
                            ' file order, so the ReportTable line for that alias should come
                            ' earlier. The table is added to VDMSourceTables only once, and the
                            ' link is stored on the table itself.
                            Dim tTable As VDMTable = ReturnVDMTableByAlias(v, TableLink.SourceTable)
                            If Not v.VDMSourceTables.Contains(tTable) Then
                                v.VDMSourceTables.Add(tTable)
                            End If
                            tTable.Links.Add(TableLink)

                        Case "GroupBy"
                            step1 = "Group By"
                            v.GroupBy.Add(Values(2))
                            If Not ASForm Then
                                ' Each group field also becomes an option in the first option list
                                ' of both charts; Summary fields below feed the second option
                                ' lists.
                                VDMMain.cmbChartOption1.Properties.Items.Add(Values(2))
                                VDMMain.cmbChartOption1_2.Properties.Items.Add(Values(2))
                            End If

                        Case "Summary"
                            step1 = "Summary"
                            v.Summary.Add(Values(2))
                            If Not ASForm Then
                                ' Summary lines are stored in v.Summary in every mode, but go into
                                ' TLSummary and the chart option lists only when a form is loaded.
                                VDMMain.ReadLegacySummaryItem(Values(2))
                                If VoV = True Then
                                    v.SummaryInfo = New MemoryStream
                                    VDMMain.TLSummary.ExportToXml(v.SummaryInfo)
                                End If
                                VDMMain.cmbChartOption2.Properties.Items.Add(Values(2))
                                VDMMain.cmbChartOption2_2.Properties.Items.Add(Values(2))
                            End If

                        Case "HideColumn"
                            step1 = "Hide Column"
                            v.HiddenColumns.Add(Values(2))

                        Case "HideSummaryColumn"
                            step1 = "Hide Summary Column"
                            v.HiddenSummaryColumns.Add(Values(2))

                        Case "FormattingViewSpecific"
                            step1 = "Formatting View Specific"
                            ' The three parts are rejoined with a !! in front of each, so every
                            ' stored entry keeps the !!a!!b!!c shape of the original line without
                            ' its key.
                            v.FormattingViewSpecific.Add("!!" & Values(2) & "!!" & Values(3) & "!!" & Values(4))

                        Case "FromStatement"
                            step1 = "From Statement"
                            If VDMConnection IsNot Nothing Then
                                ' Mid is 1-based, so starting at position 3 drops the leading ", "
                                ' left by the SourceTables appends, leaving Orders, Customers.
                                ' Without a FromStatement line the leading separator stays.
                                If VDMConnection.StrTableName.StartsWith(", ") Then
                                    VDMConnection.StrTableName = Mid(VDMConnection.StrTableName, 3, VDMConnection.StrTableName.Length)
                                End If
                            End If

                        Case "FRViewerBridgitSettings"
                            ' The three chat settings keys carry a JSON part parsed by
                            ' BridgeitSettings.FromJsonPart with the matching chat type. They
                            ' leave step1 unchanged, so a failure here is reported under the
                            ' previous step's name.
                            v.FRViewerBridgitSettings = BridgeitSettings.FromJsonPart(Values(2), BridgitChatType.FRViewer)

                        Case "FRDesignerBridgitSettings"
                            v.FRDesignerBridgitSettings = BridgeitSettings.FromJsonPart(Values(2), BridgitChatType.FRDesigner)

                        Case "VizViewerBridgitSettings"
                            v.VizViewerBridgitSettings = BridgeitSettings.FromJsonPart(Values(2), BridgitChatType.VizViewer)


                        Case "CSGrouping"
                            step1 = "CSGrouping"
                            ' v.CSGrouping is first set by a text test that ignores case. When a
                            ' form is loaded it is set again from a Boolean conversion of the same
                            ' text, which throws for text that does not convert and ends the load
                            ' at step CSGrouping.
                            v.CSGrouping = (Values(2) = "True")
                            If Not ASForm Then
                                VDMMain.chkClientSideGrouping.Checked = Values(2)
                                If Values(2) = True Then
                                    v.CSGrouping = True
                                    VDMMain.tssClientSideGrouping.Caption = "CSG Enabled"
                                Else
                                    v.CSGrouping = False
                                    VDMMain.tssClientSideGrouping.Caption = "CSG Disabled"
                                End If
                            End If

                        Case "ReplaceNumericNulls"
                            ' When a form is loaded, this stored value is later replaced by the
                            ' checkbox state, so in that mode the form wins over the file.
                            v.ReplaceNumericNulls = Values(2)
                            If Not ASForm Then
                                VDMMain.chkReplaceNumericNulls.Checked = Values(2)
                            End If

                        Case "CSSorting"
                            step1 = "CSSorting"
                            v.CSSorting = (Values(2) = "True")
                            If Not ASForm Then
                                VDMMain.chkClientSideSorting.Checked = Values(2)
                                If Values(2) = True Then
                                    v.CSSorting = True
                                    ' Besides the view and the checkbox, client-side sorting also
                                    ' writes GlobalVars.VDMSettings.CSS, a global setting that
                                    ' outlives this load.
                                    GlobalVars.VDMSettings.CSS = True
                                    VDMMain.tssClientSideSorting.Caption = "CSS Enabled"
                                Else
                                    GlobalVars.VDMSettings.CSS = False
                                    v.CSSorting = False
                                    VDMMain.tssClientSideSorting.Caption = "CSS Disabled"
                                End If
                            End If

                        ' From here the chart and export keys follow one pattern: copy the text to
                        ' the matching control when a form is loaded, and always store it on the
                        ' view. Assignments to Checked convert the text to Boolean, so text that
                        ' does not convert throws, and step1 then names the key.
                        Case "ChartType"
                            step1 = "Chart Type"
                            If Not ASForm Then VDMMain.cmbChartType.Text = Values(2)
                            v.ChartType = Values(2)

                        Case "GraphValueType"
                            step1 = "GraphValueType"
                            If Not ASForm Then VDMMain.cmbGraphValueType.Text = Values(2)
                            v.GraphValueType = Values(2)

                        Case "ChartOption1"
                            step1 = "ChartOption1"
                            If Not ASForm Then VDMMain.cmbChartOption1.Text = Values(2)
                            v.ChartOption1 = Values(2)

                        Case "ChartOption2"
                            step1 = "ChartOption2"
                            If Not ASForm Then VDMMain.cmbChartOption2.Text = Values(2)
                            v.ChartOption2 = Values(2)

                        Case "ShowTrend"
                            step1 = "ShowTrend"
                            If Not ASForm Then VDMMain.chkShowTrend.Checked = Values(2)
                            v.ShowTrend = Values(2)

                        Case "ChartTitle"
                            step1 = "ChartTitle"
                            If Not ASForm Then VDMMain.txtChartTitle.Text = Values(2)
                            v.ChartTitle = Values(2)

                        Case "SortByY"
                            step1 = "SortByY"
                            If Not ASForm Then VDMMain.chkSortByY.Checked = Values(2)
                            v.SortByY = Values(2)

                        Case "ShowAvg"
                            step1 = "ShowAvg"
                            If Not ASForm Then VDMMain.chkShowAvg.Checked = Values(2)
                            v.ShowAvg = Values(2)

                        Case "Animate"
                            step1 = "Animate"
                            If Not ASForm Then VDMMain.chkAnimate.Checked = Values(2)
                            v.Animate = Values(2)

                        Case "SmartLabels"
                            step1 = "SmartLabels"
                            If Not ASForm Then VDMMain.chkSmartLabels.Checked = Values(2)
                            v.SmartLabels = Values(2)

                        ' The key 3D maps to the _3D property because a Visual Basic identifier
                        ' cannot start with a digit; 3D2 maps to _3D2 the same way.
                        Case "3D"
                            step1 = "3D"
                            If Not ASForm Then VDMMain.chk3D.Checked = Values(2)
                            v._3D = Values(2)

                        Case "Chart1ShowLegend"
                            step1 = "Chart1ShowLegend"
                            If Not ASForm Then VDMMain.chkChart1ShowLegend.Checked = Values(2)
                            v.Chart1ShowLegend = Values(2)

                        Case "Chart1DateTime"
                            step1 = "Chart1DateTime"
                            If Not ASForm Then VDMMain.chkChart1DateTime.Checked = Values(2)
                            v.Chart1DateTime = Values(2)

                        Case "Chart1ML1"
                            step1 = "Chart1ML1"
                            If Not ASForm Then VDMMain.txtChart1ML1.Text = Values(2)
                            v.Chart1ML1 = Values(2)

                        Case "Chart1ML2"
                            step1 = "Chart1ML2"
                            If Not ASForm Then VDMMain.txtChart1ML2.Text = Values(2)
                            v.Chart1ML2 = Values(2)

                        Case "Chart1ML3"
                            step1 = "Chart1ML3"
                            If Not ASForm Then VDMMain.txtChart1ML3.Text = Values(2)
                            v.Chart1ML3 = Values(2)

                        Case "Chart1ML4"
                            step1 = "Chart1ML4"
                            If Not ASForm Then VDMMain.txtChart1ML4.Text = Values(2)
                            v.Chart1ML4 = Values(2)

                        Case "Chart1ML5"
                            step1 = "Chart1ML5"
                            If Not ASForm Then VDMMain.txtChart1ML5.Text = Values(2)
                            v.Chart1ML5 = Values(2)

                        Case "Chart1BollingerBands"
                            step1 = "Chart1BollingerBands"
                            If Not ASForm Then VDMMain.chkChart1BollingerBands.Checked = Values(2)
                            v.Chart1BollingerBands = Values(2)

                        ' The same chart settings repeat for the second chart, with a 2 suffix or
                        ' a Chart2 prefix in place of Chart1.
                        Case "ChartType2"
                            step1 = "ChartType2"
                            If Not ASForm Then VDMMain.cmbChartType2.Text = Values(2)
                            v.ChartType2 = Values(2)

                        Case "GraphValueType2"
                            step1 = "GraphValueType2"
                            If Not ASForm Then VDMMain.cmbGraphValueType2.Text = Values(2)
                            v.GraphValueType2 = Values(2)

                        Case "ChartOption1_2"
                            step1 = "ChartOption1_2"
                            If Not ASForm Then VDMMain.cmbChartOption1_2.Text = Values(2)
                            v.ChartOption1_2 = Values(2)

                        Case "ChartOption2_2"
                            step1 = "ChartOption2_2"
                            If Not ASForm Then VDMMain.cmbChartOption2_2.Text = Values(2)
                            v.ChartOption2_2 = Values(2)

                        Case "ShowTrend2"
                            step1 = "ShowTrend2"
                            If Not ASForm Then VDMMain.chkShowTrend2.Checked = Values(2)
                            v.ShowTrend2 = Values(2)

                        Case "ChartTitle2"
                            step1 = "ChartTitle2"
                            If Not ASForm Then VDMMain.txtChartTitle2.Text = Values(2)
                            v.ChartTitle2 = Values(2)

                        Case "SortByY2"
                            step1 = "SortByY2"
                            If Not ASForm Then VDMMain.chkSortByY2.Checked = Values(2)
                            v.SortByY2 = Values(2)

                        Case "ShowAvg2"
                            step1 = "ShowAvg2"
                            If Not ASForm Then VDMMain.chkShowAvg2.Checked = Values(2)
                            v.ShowAvg2 = Values(2)

                        Case "Animate2"
                            step1 = "Animate2"
                            If Not ASForm Then VDMMain.chkAnimate2.Checked = Values(2)
                            v.Animate2 = Values(2)

                        Case "SmartLabels2"
                            step1 = "SmartLabels2"
                            If Not ASForm Then VDMMain.chkSmartLabels2.Checked = Values(2)
                            v.SmartLabels2 = Values(2)

                        Case "3D2"
                            step1 = "3D2"
                            If Not ASForm Then VDMMain.chk3D2.Checked = Values(2)
                            v._3D2 = Values(2)

                        Case "Chart2ShowLegend"
                            step1 = "Chart2ShowLegend"
                            If Not ASForm Then VDMMain.chkChart2ShowLegend.Checked = Values(2)
                            v.Chart2ShowLegend = Values(2)

                        Case "Chart2DateTime"
                            step1 = "Chart2DateTime"
                            If Not ASForm Then VDMMain.chkChart2DateTime.Checked = Values(2)
                            v.Chart2DateTime = Values(2)

                        Case "Chart2ML1"
                            step1 = "Chart2ML1"
                            If Not ASForm Then VDMMain.txtChart2ML1.Text = Values(2)
                            v.Chart2ML1 = Values(2)

                        Case "Chart2ML2"
                            step1 = "Chart2ML2"
                            If Not ASForm Then VDMMain.txtChart2ML2.Text = Values(2)
                            v.Chart2ML2 = Values(2)

                        Case "Chart2ML3"
                            step1 = "Chart2ML3"
                            If Not ASForm Then VDMMain.txtChart2ML3.Text = Values(2)
                            v.Chart2ML3 = Values(2)

                        Case "Chart2ML4"
                            step1 = "Chart2ML4"
                            If Not ASForm Then VDMMain.txtChart2ML4.Text = Values(2)
                            v.Chart2ML4 = Values(2)

                        Case "Chart2ML5"
                            step1 = "Chart2ML5"
                            If Not ASForm Then VDMMain.txtChart2ML5.Text = Values(2)
                            v.Chart2ML5 = Values(2)

                        Case "Chart2BollingerBands"
                            step1 = "Chart2BollingerBands"
                            If Not ASForm Then VDMMain.chkChart2BollingerBands.Checked = Values(2)
                            v.Chart2BollingerBands = Values(2)

                        Case "ExportTitle"
                            step1 = "ExportTitle"
                            If Not ASForm Then VDMMain.txtExportTitle.Text = Values(2)
                            v.ExportTitle = Values(2)

                        Case "ExportSubTitle1"
                            step1 = "ExportSubTitle1"
                            If Not ASForm Then VDMMain.txtExportSubTitle1.Text = Values(2)
                            v.ExportSubTitle1 = Values(2)

                        Case "ExportSubTitle2" '4.0.0.5
                            step1 = "ExportSubTitle2"
                            If Not ASForm Then VDMMain.txtExportSubTitle2.Text = Values(2)
                            v.ExportSubTitle2 = Values(2)

                        Case "ExportImage"
                            step1 = "ExportImage"
                            If Not ASForm Then VDMMain.txtExportImage.Text = Values(2)
                            v.ExportImage = Values(2)

                        Case "ExportImageXAxis"
                            step1 = "ExportImageXAxis"
                            If Not ASForm Then VDMMain.txtExportImageXAxis.Text = Values(2)
                            v.ExportImageXAxis = Values(2)

                        Case "ExportImageYAxis"
                            step1 = "ExportImageYAxis"
                            If Not ASForm Then VDMMain.txtExportImageYAxis.Text = Values(2)
                            v.ExportImageYAxis = Values(2)

                        Case "ExportImageHeight" '4.0.0.6
                            step1 = "ExportImageHeight"
                            If Not ASForm Then VDMMain.txtExportImageHeight.Text = Values(2)
                            ' Height and width go through CInt, so non-numeric text throws here,
                            ' while the form control receives the raw text.
                            v.ExportImageHeight = CInt(Values(2))

                        Case "ExportImageWidth" '4.0.0.6
                            step1 = "ExportImageWidth"
                            If Not ASForm Then VDMMain.txtExportImageWidth.Text = Values(2)
                            v.ExportImageWidth = CInt(Values(2))

                        Case "ExportTitleLocation"
                            step1 = "ExportTitleLocation"
                            If Not ASForm Then VDMMain.txtExportTitleLocation.Text = Values(2)
                            v.ExportTitleLocation = Values(2)

                        Case "ExportFirstRow"
                            step1 = "ExportFirstRow"
                            If Not ASForm Then VDMMain.txtExportFirstRow.Text = Values(2)
                            v.ExportFirstRow = Values(2)

                        Case "ExportAlternateRowColor"
                            step1 = "ExportAlternateRowColor"
                            ' The key ExportAlternateRowColor drives a checkbox named
                            ' chkAlternateRowColor, without the Export prefix.
                            If Not ASForm Then VDMMain.chkAlternateRowColor.Checked = Values(2)
                            v.ExportAlternateRowColor = Values(2)


                        Case "CityLocation"
                            step1 = "CityLocation"
                            ' The map keys write to GlobalVars.VDMMapProperty. The Map Type step
                            ' after the loop reads it to decide whether the map must refresh.
                            If Not ASForm Then GlobalVars.VDMMapProperty.CityLocation = Values(2)
                            v.CityLocation = Values(2)

                        Case "ShowDetail"
                            step1 = "ShowDetail"
                            If Not ASForm Then
                                GlobalVars.VDMMapProperty.ShowDetail = Values(2)
                            End If
                            v.ShowDetail = Values(2)

                        Case "StateLocation"
                            step1 = "StateLocation"
                            If Not ASForm Then GlobalVars.VDMMapProperty.StateLocation = Values(2)
                            v.StateLocation = Values(2)

                        Case "Value"
                            step1 = "Value"
                            If Not ASForm Then GlobalVars.VDMMapProperty.Value = Values(2)
                            v.Value = Values(2)

                        Case "AdvancedDetails"
                            step1 = "AdvancedDetails"
                            ' AppendText adds to whatever the rich editor already holds, so
                            ' several AdvancedDetails lines accumulate in the editor, while
                            ' v.AdvancedDetails keeps only the last one.
                            If Not ASForm Then VDMMain.txtSQLAdvancedDetails.Document.AppendText(Values(2).Replace("<br/>", vbNewLine))
                            v.AdvancedDetails = Values(2).Replace("<br/>", vbNewLine)

                        Case "UseAdvancedQuery"
                            step1 = "UseAdvancedQuery"
                            ' Besides the checkbox, the choice sets VDMMain.SearchType to Advanced
                            ' or Standard and shows or hides the advanced-query indicator.
                            v.UseAdvancedQuery = (Values(2) = "True")
                            If Not ASForm Then
                                If Values(2) = "True" Then
                                    VDMMain.chkUseAdvancedQuery.Checked = True
                                    v.UseAdvancedQuery = True
                                    VDMMain.SearchType = "Advanced"
                                    VDMMain.txtAdvancedQueryEnabled.Visibility = BarItemVisibility.Always
                                Else
                                    VDMMain.chkUseAdvancedQuery.Checked = False
                                    v.UseAdvancedQuery = False
                                    VDMMain.SearchType = "Standard"
                                    VDMMain.txtAdvancedQueryEnabled.Visibility = BarItemVisibility.Never
                                End If
                            End If

                        Case "AutoDetectACEDataTypes" '4.5.10.20
                            step1 = "AutoDetectACEDataTypes"
                            ' Only text equal to True, ignoring case, gives True; anything else
                            ' gives False instead of throwing. The control is checked for Nothing
                            ' before use.
                            v.AutoDetectAceDataTypes = If(Values(2) = "True", True, False)
                            If Not ASForm Then
                                If VDMMain.ChkAutoDetectAceDataTypes IsNot Nothing Then
                                    VDMMain.ChkAutoDetectAceDataTypes.Checked = v.AutoDetectAceDataTypes
                                End If
                            End If

                        Case "VDMNotes"
                            step1 = "VDMNotes"
                            ' Plain-text notes go to the editor's Text. A StartNotesInfo block
                            ' instead loads RTF into the same editor, and only this plain form is
                            ' kept on the view.
                            If Not ASForm Then VDMMain.TxtNotes.Text = Values(2).Replace("<br/>", vbNewLine)
                            v.VDMNotes = Values(2).Replace("<br/>", vbNewLine)

                        Case "SummaryOnlyView"
                            step1 = "SummaryOnlyView"
                            v.SummaryOnlyView = Values(2)
                            ' PerformClick runs the menu item's click handler, so its effects
                            ' happen in the middle of parsing, before the remaining lines are
                            ' read.
                            If v.SummaryOnlyView = True Then
                                If Not ASForm Then VDMMain.SummaryOnlyViewToolStripMenuItem.PerformClick()
                            End If

                        Case "SelectDistinct"
                            step1 = "SelectDistinct"
                            v.SelectDistinct = Values(2)
                            If Not ASForm Then
                                If Values(2) = "True" Then
                                    VDMMain.chkSelectDistinct.Checked = True
                                Else
                                    VDMMain.chkSelectDistinct.Checked = False
                                End If
                            End If

                        Case "DateGroupingOptions"
                            step1 = "DateGroupingOptions"
                            v.DateGroupingOptions = Values(2)
                            ' Matched ignoring case. The label stays in the local
                            ' DateGroupingOptions until PopulateGroups uses it after the loop.
                            Select Case v.DateGroupingOptions
                                Case "Month"
                                    DateGroupingOptions = "Month/Year"
                                Case "Year"
                                    DateGroupingOptions = "Year"
                                Case "Decile"
                                    DateGroupingOptions = "Decile"

                            End Select

                        Case "DateGroupingIndex"
                            step1 = "DateGroupingIndex"
                            v.DateGroupingIndex = CInt(Values(2))

                        Case "INORDER"
                            step1 = "INORDER"
                            ' CBool throws on text that does not convert to Boolean, and the error
                            ' then names step INORDER.
                            v.INORDER = CBool(Values(2))
                            If Not ASForm Then VDMMain.chkINORDER.Checked = CBool(Values(2))

                        Case "DataWarehouseDetails"
                            ' The data warehouse keys do not update step1, so a CBool failure here
                            ' is reported under whatever step ran before.
                            v.DataWarehouseDetails = CBool(Values(2))
                            If Not ASForm Then VDMMain.ChkDataWarehouseDetails.Checked = CBool(Values(2))

                        Case "DataWarehouseDetailsAppend"
                            v.DataWarehouseDetailsAppend = CBool(Values(2))
                            If Not ASForm Then VDMMain.ChkDataWarehouseAppendDetails.Checked = CBool(Values(2))

                        Case "DataWarehouseDetailsConnection"
                            v.DataWarehouseDetailsConnection = Values(2)
                            If Not ASForm Then
                                VDMMain.EditItemDataWarehouseDetailsConnection.EditValue = Values(2)
                            End If

                        Case "DataWarehouseDetailsTable"
                            v.DataWarehouseDetailsTable = Values(2)
                            If Not ASForm Then
                                VDMMain.EditItemDatawarehouseDetailsTable.EditValue = Values(2)
                            End If

                        Case "DataWarehouseSummary"
                            v.DataWarehouseSummary = CBool(Values(2))
                            If Not ASForm Then VDMMain.ChkDatawarehouseSummary.Checked = CBool(Values(2))

                        Case "DataWarehouseSummaryAppend"
                            v.DataWarehouseSummaryAppend = CBool(Values(2))
                            If Not ASForm Then VDMMain.ChkDatawarehouseAppendSummary.Checked = CBool(Values(2))

                        Case "DataWarehouseSummaryConnection"
                            v.DataWarehouseSummaryConnection = Values(2)
                            If Not ASForm Then VDMMain.EditItemDatawarehouseSummaryConnection.EditValue = Values(2)

                        Case "DataWarehouseSummaryTable"
                            v.DataWarehouseSummaryTable = Values(2)
                            If Not ASForm Then
                                VDMMain.EditItemDatawarehouseSummaryTable.EditValue = Values(2)
                            End If

                        Case "StartDVGDetails" '4.0.0.2
                            step1 = "StartDVGDetails"
                            ' Detail grid layouts are read only outside a running view of views.
                            ' When RunInfo.IsVoV is set, only the marker line is used up here, and
                            ' the block's inner lines go through the main loop one at a time.
                            If Not GlobalVars.RunInfo.IsVoV Then
                                ' Steps past the marker. The loop below gathers lines until it
                                ' stops on the end marker, and the main loop's increment then
                                ' moves past it.
                                i = i + 1
                                v.DVGDetails = New MemoryStream
                                Dim Utf8Encoding As New UTF8Encoding

                                Dim DVGDetails As String = ""
                                While VVDM.Item(i) <> "!!EndDVGDetails!!"
                                    ' Lines are concatenated without separators, and the UTF-8
                                    ' bytes go into a stream rewound to 0 so ApplyDetailMemStream
                                    ' reads from the start. If the end marker is absent, the index
                                    ' runs past the list and the exception ends the load at this
                                    ' step.
                                    DVGDetails = DVGDetails & VVDM.Item(i)
                                    i = i + 1
                                End While
                                Dim FRMBytes As Byte() = Utf8Encoding.GetBytes(DVGDetails)
                                v.DVGDetails.Write(FRMBytes, 0, FRMBytes.Length)
                                v.DVGDetails.Position = 0
                                If Not ASForm Then VDMMain.ApplyDetailMemStream(v)
                            End If
                        Case "StartDVGDetailsAlternate" '4.0.0.2
                            step1 = "StartDVGDetailsAlternate"
                            If Not GlobalVars.RunInfo.IsVoV Then
                                i = i + 1
                                ' Each alternate detail layout gets its own AlternateDVG stream
                                ' and is appended to v.AlternateDetails in file order; none is
                                ' applied to the form here.
                                Dim infomemstram As New AlternateDVG
                                Dim Utf8Encoding As New UTF8Encoding

                                Dim DVGDetails As String = ""
                                While VVDM.Item(i) <> "!!EndDVGDetailsAlternate!!"
                                    DVGDetails = DVGDetails & VVDM.Item(i)
                                    i = i + 1
                                End While
                                Dim FRMBytes As Byte() = Utf8Encoding.GetBytes(DVGDetails)
                                infomemstram.MemStream.Write(FRMBytes, 0, FRMBytes.Length)
                                infomemstram.MemStream.Position = 0
                                v.AlternateDetails.Add(infomemstram)
                            End If

                        Case "StartCommandTable"
                            step1 = "StartCommandTable"
                            ' The command table block is collected first and parsed afterwards. It
                            ' is read in every mode, including a running view of views.
                            i = i + 1
                            Dim rawctableinfo As New List(Of String)
                            While VVDM.Item(i) <> "!!EndCommandTable!!"
                                rawctableinfo.Add(VVDM.Item(i))
                                i = i + 1
                            End While
                            Dim ctable As New CTable
                            For n As Integer = 0 To rawctableinfo.Count - 1
                                Dim tline As String() = Split(rawctableinfo.Item(n), "!!", , CompareMethod.Text)
                                ' Inner lines use the same !! format with the property name at
                                ' index 1. !!CommandField!!a||b||c||d||e gives Name a, Description
                                ' b, FieldName c, DataType d and FieldEndCharacter e. A blank
                                ' inner line splits into one element, so tline(1) throws.
                                Select Case tline(1)
                                    Case "Name"
                                        ctable.Name = tline(2)
                                    Case "CommandField"
                                        Dim ctableinfo As String() = Split(tline(2), "||", , CompareMethod.Text)
                                        Dim ctvalues As New CommandValue
                                        ctvalues.Name = ctableinfo(0)
                                        ctvalues.Description = ctableinfo(1)
                                        ctvalues.FieldName = ctableinfo(2)
                                        ctvalues.DataType = ctableinfo(3)
                                        ctvalues.FieldEndCharacter = ctableinfo(4)
                                        ctable.CValues.Add(ctvalues)
                                    Case "CommandString"
                                        ctable.CommandText = tline(2).Replace("<br/>", vbNewLine)
                                    Case "ReplaceFieldNames"
                                        ctable.ReplaceFieldNames = tline(2)
                                End Select
                            Next
                            v.CommandTables.Add(ctable)
                        Case "StartDVGSummaryAlternate" '4.0.0.2
                            step1 = "StartDVGDetailsAlternate"
                            ' Mirrors the alternate detail block, but stops at
                            ' !!EndDVGSummaryAlternate!! and appends to v.AlternateSummary.
                            If Not GlobalVars.RunInfo.IsVoV Then
                                i = i + 1
                                Dim infomemstram As New AlternateDVG
                                Dim Utf8Encoding As New UTF8Encoding

                                Dim DVGSummary As String = ""
                                While VVDM.Item(i) <> "!!EndDVGSummaryAlternate!!"
                                    DVGSummary = DVGSummary & VVDM.Item(i)
                                    i = i + 1
                                End While
                                Dim FRMBytes As Byte() = Utf8Encoding.GetBytes(DVGSummary)
                                infomemstram.MemStream.Write(FRMBytes, 0, FRMBytes.Length)
                                infomemstram.MemStream.Position = 0
                                v.AlternateSummary.Add(infomemstram)
                            End If

                        Case "StartFilterInfo"
                            step1 = "StartFilterInfo"
                            i = i + 1
                            ' Replacing FilterInfo here discards anything the legacy Filter lines
                            ' exported earlier. The XML is imported into TLFilter only when a form
                            ' is loaded.
                            v.FilterInfo = New MemoryStream
                            Dim Utf8Encoding As New UTF8Encoding

                            Dim FRMTemplate As String = ""
                            While VVDM.Item(i) <> "!!EndFilterInfo!!"
                                FRMTemplate = FRMTemplate & VVDM.Item(i)
                                i = i + 1
                            End While
                            Dim FRMBytes As Byte() = Utf8Encoding.GetBytes(FRMTemplate)
                            v.FilterInfo.Write(FRMBytes, 0, FRMBytes.Length)
                            v.FilterInfo.Position = 0
                            If Not ASForm Then VDMMain.TLFilter.ImportFromXml(v.FilterInfo)

                        Case "StartGroupInfo"
                            step1 = "StartGroupInfo"
                            i = i + 1
                            ' The grouping, summary and sorting blocks follow the same steps. Each
                            ' fills its own stream and imports it into its own tree list when a
                            ' form is loaded.
                            v.GroupInfo = New MemoryStream
                            Dim Utf8Encoding As New UTF8Encoding

                            Dim FRMTemplate As String = ""
                            While VVDM.Item(i) <> "!!EndGroupInfo!!"
                                FRMTemplate = FRMTemplate & VVDM.Item(i)
                                i = i + 1
                            End While
                            Dim FRMBytes As Byte() = Utf8Encoding.GetBytes(FRMTemplate)
                            v.GroupInfo.Write(FRMBytes, 0, FRMBytes.Length)
                            v.GroupInfo.Position = 0
                            If Not ASForm Then VDMMain.TLGrouping.ImportFromXml(v.GroupInfo)

                        Case "StartSummaryInfo"
                            step1 = "StartSummaryInfo"
                            i = i + 1
                            v.SummaryInfo = New MemoryStream
                            Dim Utf8Encoding As New UTF8Encoding

                            Dim FRMTemplate As String = ""
                            While VVDM.Item(i) <> "!!EndSummaryInfo!!"
                                FRMTemplate = FRMTemplate & VVDM.Item(i)
                                i = i + 1
                            End While
                            Dim FRMBytes As Byte() = Utf8Encoding.GetBytes(FRMTemplate)
                            v.SummaryInfo.Write(FRMBytes, 0, FRMBytes.Length)
                            v.SummaryInfo.Position = 0
                            If Not ASForm Then VDMMain.TLSummary.ImportFromXml(v.SummaryInfo)

                        Case "StartSortingInfo"
                            step1 = "StartSortingInfo"
                            i = i + 1
                            v.SortingInfo = New MemoryStream
                            Dim Utf8Encoding As New UTF8Encoding

                            Dim FRMTemplate As String = ""
                            While VVDM.Item(i) <> "!!EndSortingInfo!!"
                                FRMTemplate = FRMTemplate & VVDM.Item(i)
                                i = i + 1
                            End While
                            Dim FRMBytes As Byte() = Utf8Encoding.GetBytes(FRMTemplate)
                            v.SortingInfo.Write(FRMBytes, 0, FRMBytes.Length)
                            v.SortingInfo.Position = 0
                            If Not ASForm Then VDMMain.TLSorting.ImportFromXml(v.SortingInfo)

                        Case "StartTableInfo"
                            step1 = "StartTableInfo"
                            i = i + 1
                            ' Table XML is not applied to a control. It is read into the local
                            ' DataSet d, which PopulateTables uses after the loop unless
                            ' CheckVersion replaces it.
                            v.TableInfo = New MemoryStream
                            Dim Utf8Encoding As New UTF8Encoding

                            Dim FRMTemplate As String = ""
                            While VVDM.Item(i) <> "!!EndTableInfo!!"
                                FRMTemplate = FRMTemplate & VVDM.Item(i)
                                i = i + 1
                            End While
                            Dim FRMBytes As Byte() = Utf8Encoding.GetBytes(FRMTemplate)
                            v.TableInfo.Write(FRMBytes, 0, FRMBytes.Length)
                            v.TableInfo.Position = 0
                            If Not ASForm Then d.ReadXml(v.TableInfo)

                        Case "StartMDXColumnInfo"
                            step1 = "StartMDXColumnInfo"
                            i = i + 1
                            ' The three MDX blocks feed the column-group, row-group and measure
                            ' tree lists. They are read in every mode and imported only when a
                            ' form is loaded.
                            v.MDXColumnInfo = New MemoryStream
                            Dim Utf8Encoding As New UTF8Encoding

                            Dim FRMTemplate As String = ""
                            While VVDM.Item(i) <> "!!EndMDXColumnInfo!!"
                                FRMTemplate = FRMTemplate & VVDM.Item(i)
                                i = i + 1
                            End While
                            Dim FRMBytes As Byte() = Utf8Encoding.GetBytes(FRMTemplate)
                            v.MDXColumnInfo.Write(FRMBytes, 0, FRMBytes.Length)
                            v.MDXColumnInfo.Position = 0
                            If Not ASForm Then VDMMain.TLColumnGroups.ImportFromXml(v.MDXColumnInfo)

                        Case "StartMDXRowInfo"
                            step1 = "StartMDXColumnInfo"
                            i = i + 1
                            v.MDXRowInfo = New MemoryStream
                            Dim Utf8Encoding As New UTF8Encoding

                            Dim FRMTemplate As String = ""
                            While VVDM.Item(i) <> "!!EndMDXRowInfo!!"
                                FRMTemplate = FRMTemplate & VVDM.Item(i)
                                i = i + 1
                            End While
                            Dim FRMBytes As Byte() = Utf8Encoding.GetBytes(FRMTemplate)
                            v.MDXRowInfo.Write(FRMBytes, 0, FRMBytes.Length)
                            v.MDXRowInfo.Position = 0
                            If Not ASForm Then VDMMain.TLRowGroups.ImportFromXml(v.MDXRowInfo)

                        Case "StartMDXMeasuresInfo"
                            step1 = "StartMDXColumnInfo"
                            i = i + 1
                            v.MDXMeasureInfo = New MemoryStream
                            Dim Utf8Encoding As New UTF8Encoding

                            Dim FRMTemplate As String = ""
                            While VVDM.Item(i) <> "!!EndMDXMeasuresInfo!!"
                                FRMTemplate = FRMTemplate & VVDM.Item(i)
                                i = i + 1
                            End While
                            Dim FRMBytes As Byte() = Utf8Encoding.GetBytes(FRMTemplate)
                            v.MDXMeasureInfo.Write(FRMBytes, 0, FRMBytes.Length)
                            v.MDXMeasureInfo.Position = 0
                            If Not ASForm Then VDMMain.TLMeasures.ImportFromXml(v.MDXMeasureInfo)

                        Case "StartNotesInfo"
                            step1 = "StartMDXColumnInfo"
                            i = i + 1
                            ' The notes RTF lives only in this local stream and the editor.
                            ' Nothing is stored on v, so a form-less load keeps no notes from this
                            ' block.
                            Dim MemStream As New MemoryStream
                            Dim Utf8Encoding As New UTF8Encoding

                            Dim RTFInfo As String = ""
                            While VVDM.Item(i) <> "!!EndNotesInfo!!"
                                RTFInfo = RTFInfo & VVDM.Item(i)
                                i = i + 1
                            End While
                            Dim RTFBytes As Byte() = Utf8Encoding.GetBytes(RTFInfo)
                            MemStream.Write(RTFBytes, 0, RTFBytes.Length)
                            MemStream.Position = 0
                            If Not ASForm Then VDMMain.TxtNotes.LoadDocument(MemStream, DevExpress.XtraRichEdit.DocumentFormat.Rtf)

                        Case "StartDVGSummary" '4.0.0.2
                            step1 = "StartDVGSummary"
                            ' Unlike the detail layout, the summary layout is read even during a
                            ' running view of views, and RestoreSummaryGridLayout is raised even
                            ' when no form is loaded.
                            i = i + 1
                            v.DVGSummary = New MemoryStream
                            Dim Utf8Encoding As New UTF8Encoding

                            Dim DVGDetails As String = ""
                            While VVDM.Item(i) <> "!!EndDVGSummary!!"
                                DVGDetails = DVGDetails & VVDM.Item(i)
                                i = i + 1
                            End While
                            Dim FRMBytes As Byte() = Utf8Encoding.GetBytes(DVGDetails)
                            v.DVGSummary.Write(FRMBytes, 0, FRMBytes.Length)
                            v.DVGSummary.Position = 0
                            GlobalVars.RestoreSummaryGridLayout = True
                            If Not ASForm Then VDMMain.ApplySummaryMemStream(v)

                        Case "StartChartInfo"
                            step1 = "StartChartInfo"
                            i = i + 1
                            v.ChartInfo = New MemoryStream
                            Dim Utf8Encoding As New UTF8Encoding

                            Dim FRMTemplate As String = ""
                            While VVDM.Item(i) <> "!!EndChartInfo!!"
                                FRMTemplate = FRMTemplate & VVDM.Item(i)
                                i = i + 1
                            End While
                            Dim FRMBytes As Byte() = Utf8Encoding.GetBytes(FRMTemplate)
                            v.ChartInfo.Write(FRMBytes, 0, FRMBytes.Length)
                            v.ChartInfo.Position = 0
                            ' Both Try blocks discard any chart loading error, so a damaged chart
                            ' layout leaves the chart control as it was and the rest of the view
                            ' still loads. The stream stays on v either way.
                            Try
                                If v.ChartInfo IsNot Nothing Then
                                    Try
                                        If Not ASForm Then VDMMain.ChartControl1.LoadFromStream(v.ChartInfo)
                                    Catch ex As Exception

                                    End Try
                                End If
                            Catch ex As Exception

                            End Try

                        Case "Parameter"
                            step1 = "Parameter"

                            ' Fields 2 to 12 are fixed: name, type, dynamic flag, default value,
                            ' value list, dynamic query, data type, object identifier,
                            ' description, prompt page and order. Fields 25 to 35 are optional and
                            ' each is read only when the line is long enough, so shorter lines
                            ' keep defaults of "" or False.
                            Dim Val As New ViewParameter With {
                                .Name = Values(2),
                                .Type = Values(3),
                                .Dynamic = CBool(Values(4)),
                                .DefaultValue = (Values(5)).Replace("<br/>", vbNewLine),
                                .DefaultQueryValue = If(Values.Count > 25, Values(25), ""),
                                .ResetOnSearch = If(Values.Count > 26, Values(26), False),
                                .DynamicDefaultValue = If(Values.Count > 27, Values(27), False),
                                .EnabledByExpression = If(Values.Count > 28, (Values(28)).Replace("<br/>", vbNewLine), ""),
                                .RestrictList = If(Values.Count > 29, Values(29), False),
                                .QueryOverride_Enabled = If(Values.Count > 30, Values(30), False),
                                .QueryOverride_Dynamic = If(Values.Count > 31, Values(31), False),
                                .QueryOverride_Value = If(Values.Count > 32, (Values(32)).Replace("<br/>", vbNewLine), ""),
                                .QueryOverride_ParameterOverride = If(Values.Count > 33, (Values(33)).Replace("<br/>", vbNewLine), ""),
                                .QueryOverride_ParameterOverrideValue = If(Values.Count > 34, (Values(34)).Replace("<br/>", vbNewLine), ""),
                                .UseQueryDefaultValueForScheduling = If(Values.Count > 35, Values(35), False)
                            }

                            ' The value list is comma-separated, with each item either
                            ' value||description or a bare value. 1||Open,2||Closed,3 gives three
                            ' entries, the last with an empty description. An empty field still
                            ' yields one entry with an empty value, because Split returns one
                            ' empty string for empty input.
                            Dim PVV As String() = Split(Values(6), ",", , CompareMethod.Text)
                            Dim j As Integer = 0
                            For j = 0 To PVV.Count - 1
                                Dim xml As String() = Split(PVV(j), "||", , CompareMethod.Text)
                                If xml.Count > 1 Then
                                    Val.ValueList.Add(New ParameterValue With {.Value = xml(0), .Description = xml(1)})
                                Else
                                    Val.ValueList.Add(New ParameterValue With {.Value = PVV(j), .Description = ""})
                                End If

                            Next

                            Val.DynamicQuery = (Values(7)).Replace("<br/>", vbNewLine)
                            Val.DataType = Values(8)
                            Val.ObjectIdentifier = Values(9)
                            Val.Description = Values(10)
                            ' PromptPage and Order go through CInt, so both fields must be
                            ' numeric.
                            Val.PromptPage = CInt(Values(11))
                            Val.Order = CInt(Values(12))
                            ' The remaining positional fields come in tiers, each guarded by a
                            ' length check on the split line. The tiers are: the enabled and
                            ' variable-filter flags, the suppress-SQL trio, Required, the
                            ' enabled-by pair, then the dialog type and date and time formats.
                            If Values.Count >= 14 Then
                                Val.Enabled = CBool(Values(13))
                                Val.VariableFilter = CBool(Values(14))

                                If Values.Count >= 17 Then
                                    Val.AllowSuppressSQL = CBool(Values(15))
                                    Val.SQLStatement = Values(16)
                                    Val.SuppressValue = Values(17)

                                    If Values.Count >= 19 Then
                                        Val.Required = CBool(Values(18))

                                        'This check is to get past a missing index error for the version 4.0.0.7
                                        If Values.Count >= 20 Then
                                            Val.EnabledByParameter = Values(19)
                                            Val.ParameterValue = Values(20)

                                            If Values.Count > 21 Then
                                                Val.DialogType = Values(21)
                                                If Values.Count >= 25 Then
                                                    Val.DateTimePickerType = Values(22)
                                                    Val.DateFormat = Values(23)
                                                    Val.TimeFormat = Values(24)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            v.Parameters.Add(Val)

                        Case "ParameterValue"
                            ' Saved parameter values are kept as name!!value strings, using the
                            ' same separator as the file.
                            v.SavedParameters.Add(Values(2) & "!!" & Values(3))

                        Case "VariableFilter" '4.0.0.6
                            step1 = "VariableFilter"
                            Dim VariableFilter As New VDMVariableFilter With {.Name = Values(2), .Statement = (Values(3)).Replace("<br/>", vbNewLine)}
                            v.VariableFilters.Add(VariableFilter)
                            ' Only the name goes to the form's list; the statement stays on
                            ' v.VariableFilters.
                            If Not ASForm Then VDMMain.lstVariableFilters.Items.Add(VariableFilter.Name)

                        Case "NumberOfParameterPages" '4.0.0.4
                            step1 = "NumberOfParameterPages"
                            v.NumberOfParameterPages = CInt(Values(2))
                            If Not ASForm Then VDMMain.txtNumberOfParameterPages.Text = v.NumberOfParameterPages

                        Case "StartPivotInfo" '4.0.0.5
                            step1 = "StartPivotInfo"
                            i = i + 1
                            v.PivotInfo = New MemoryStream
                            Dim Utf8Encoding As New UTF8Encoding

                            Dim FRMTemplate As String = ""
                            While VVDM.Item(i) <> "!!EndPivotInfo!!"
                                FRMTemplate = FRMTemplate & VVDM.Item(i)
                                i = i + 1
                            End While
                            Dim FRMBytes As Byte() = Utf8Encoding.GetBytes(FRMTemplate)
                            v.PivotInfo.Write(FRMBytes, 0, FRMBytes.Length)
                            v.PivotInfo.Position = 0
                            If Not ASForm Then VDMMain.ApplyPivotMemStream(v)

                        Case "StartDetailData"
                            step1 = "StartDetailData"
                            i = i + 1
                            ' The temp file sits beside the view. The name is cut at the first
                            ' .VDM, ignoring case, and a timestamp plus .vdmtemp is added.
                            ' C:\Views\Sales.vdm becomes C:\Views\Sales, followed by yyyyMMdd_, a
                            ' 12-hour hour, then minutes and seconds without leading zeros.
                            Dim TempFileName As String = Split(FileName, ".VDM", , CompareMethod.Text)(0) & DateTime.Now.ToString("yyyyMMdd_hh%m%s") & ".vdmtemp"
                            Dim tw As New StreamWriter(TempFileName)
                            While VVDM.Item(i) <> "!!EndDetailData!!"
                                ' Lines are written back with newlines so ReadXml sees the XML as
                                ' saved. The writer is closed before reading, the temp file is
                                ' deleted afterwards, and HasSavedData is raised as soon as the
                                ' block is consumed.
                                tw.Write(VVDM.Item(i) & vbNewLine)
                                i = i + 1
                            End While
                            GlobalVars.HasSavedData = True
                            tw.Close()
                            v.SavedDetailData.ReadXml(TempFileName)
                            FileSystem.Kill(TempFileName)

                        Case "StartSavedDataSet" '4.2.0.6 - Used to replace StartDetailData.
                            step1 = "StartSavedDataSet"
                            ' ReadSavedDataSet receives the line list and the cursor. Saved data
                            ' is marked, and the first table copied into SavedDetailData, only
                            ' when the result is not Nothing and has at least one table.
                            v.LoadedDataSet = ReadSavedDataSet(VVDM, i)
                            If v.LoadedDataSet IsNot Nothing Then
                                If v.LoadedDataSet.Tables.Count > 0 Then
                                    GlobalVars.HasSavedData = True
                                    v.SavedDetailData = v.LoadedDataSet.Tables(0).Copy()
                                End If
                            End If

                        Case "StartFinishedReport" '4.0.0.2
                            step1 = "StartFinishedReport"
                            i = i + 1
                            ' The finished report lines are gathered verbatim, and the result of
                            ' ReportLayoutLoader.GetReportLinesAsXmlIfNeeded replaces the list. A
                            ' non-empty list later triggers GetFinishedReportParameters.
                            v.FinishedReport = New ArrayList
                            While VVDM.Item(i) <> "!!EndFinishedReport!!"
                                v.FinishedReport.Add(VVDM.Item(i))
                                i = i + 1
                            End While
                            v.FinishedReport = ReportLayoutLoader.GetReportLinesAsXmlIfNeeded(v.FinishedReport)

                        Case "SubReportLink"
                            step1 = "SubReportLink"
                            ' The value has the form SubReport|Report, so Sub1|Main links
                            ' subreport Sub1 to report Main. A value without | makes sval(1)
                            ' throw.
                            Dim sval As String() = Split(Values(2), "|", , CompareMethod.Text)
                            Dim subreportRelation As New SubReportLink With {.SubReport = sval(0), .Report = sval(1)}
                            v.SubReportLinks.Add(subreportRelation)

                        Case "StartSubReport"
                            step1 = "StartSubReport"
                            i = i + 1
                            ' Subreport lines get the same conversion as the main report. They are
                            ' then loaded into a temporary XtraReport only to read its name, and
                            ' Using disposes that report once the name is taken.
                            Dim SubReport As New FRSubReport
                            While VVDM.Item(i) <> "!!EndSubReport!!"
                                SubReport.Report.Add(VVDM.Item(i))
                                i = i + 1
                            End While
                            SubReport.Report = ReportLayoutLoader.GetReportLinesAsXmlIfNeeded(SubReport.Report)
                            Using xrp As DevExpress.XtraReports.UI.XtraReport = ReportLayoutLoader.LoadReportXtraReport(SubReport.Report)
                                SubReport.Name = GetFinishedReportSubReportName(xrp)
                            End Using
                            v.SubReports.Add(SubReport)

                        Case "StartVisualizeData" '4.0.0.3
                            step1 = "StartVisualizeData"
                            i = i + 1
                            ' Visualize lines are kept raw in v.Visualize; nothing is applied to
                            ' the form here.
                            v.Visualize = New ArrayList
                            While VVDM.Item(i) <> "!!EndVisualizeData!!"
                                v.Visualize.Add(VVDM.Item(i))
                                i = i + 1
                            End While

                        Case "FinishedReportDataTable"
                            step1 = "FinishedReportDataTable"
                            v.FinishedReportDatatable = Values(2)

                        Case "SummaryPivotTable"
                            step1 = "SummaryPivotTable"
                            v.SummaryPivotTable = Values(2)
                            If Not ASForm Then VDMMain.chkUseSummaryData.Checked = Values(2)

                        Case "EmbedExpressions"
                            step1 = "EmbedExpressions"
                            If Values(2) = "True" Then
                                If Not ASForm Then VDMMain.chkEmbedExpressions.Checked = True
                                v.EmbedExpressions = True
                            Else
                                If Not ASForm Then VDMMain.chkEmbedExpressions.Checked = False
                                v.EmbedExpressions = False
                            End If

                        Case "EmbedCommandTables"
                            step1 = "EmbedCommandTables"
                            VoVEmbeddedCTs = True
                            If Values(2) = "True" Then
                                If Not ASForm Then VDMMain.ChkEmbeddedCTs.Checked = True
                                v.EmbededCommandTables = True
                            Else
                                If Not ASForm Then VDMMain.ChkEmbeddedCTs.Checked = False
                                v.EmbededCommandTables = False
                            End If

                        Case "RedactQuery"
                            step1 = "RedactQuery"
                            If Values(2) = "True" Then
                                If Not ASForm Then VDMMain.ChkRedactQuery.Checked = True
                                v.RedactQuery = True
                            Else
                                If Not ASForm Then VDMMain.ChkRedactQuery.Checked = False
                                v.RedactQuery = False
                            End If

                        Case "MultiQuerySplitter"
                            step1 = "MultiQuerySplitter"
                            If Values(2) = "True" Then
                                v.MultiQuerySplitter = Values(2)
                            Else
                                v.MultiQuerySplitter = Values(2)
                            End If

                        Case "MultiQueryNameSplitter"
                            step1 = "MultiQueryNameSplitter"
                            If Values(2) = "True" Then
                                v.MultiQueryNameSplitter = Values(2)
                            Else
                                v.MultiQueryNameSplitter = Values(2)
                            End If

                        Case "Expression"
                            step1 = "Expression"

                            ' The key prefix is removed so the expression's fields start at index
                            ' 0. !!Expression!!Margin!!True!!False!![Price]-[Cost]!!Decimal gives
                            ' name Margin, detail True, summary False, the expression text, and
                            ' type Decimal. String.Replace matches case exactly, even though the
                            ' Case match ignored it.
                            Dim Expressions As String() = Split(VVDM.Item(i).ToString.Replace("!!Expression!!", ""), "!!", , CompareMethod.Text)
                            Dim vdmexpression As New VDMExpression With {.Name = Expressions(0), .DetailExpression = CBool(Expressions(1)), .SummaryExpression = CBool(Expressions(2)), .Expression = Expressions(3), .DataType = Expressions(4)}
                            v.EmbededExpressions.Add(vdmexpression)

                        Case "ExpandableGroups"
                            step1 = "ExpandableGroups"
                            v.ExpandableGroups = (Values(2) = "True")
                            If Not ASForm Then
                                If Values(2) = "True" Then
                                    v.ExpandableGroups = True
                                    VDMMain.chkExpandableExcelGroups.Checked = True
                                Else
                                    v.ExpandableGroups = False
                                    VDMMain.chkExpandableExcelGroups.Checked = False
                                End If
                            End If

                        Case "DefaultControl"
                            step1 = "DefaultControl"
                            v.DefaultControl = Values(2)
                            ' SetDefaultControl receives the whole view, so it sees only the keys
                            ' parsed before this line.
                            If Not ASForm Then VDMMain.SetDefaultControl(v)

                        Case "VisualizeAutoRefresh"
                            ' VisualizeAutoRefresh, VisualizeInterval, the two slide-show keys,
                            ' RestoreBetweenSlides, NativeSQL, UseTableAlias, NullValueText and
                            ' the two transpose keys write form controls without checking ASForm.
                            ' The first four are skipped during a running view of views.
                            If Not GlobalVars.RunInfo.IsVoV Then
                                v.VisualizeAutoRefresh = Values(2)
                                VDMMain.ChkAutoRefreshVisualize.Checked = v.VisualizeAutoRefresh
                            End If

                        Case "VisualizeInterval"
                            If Not GlobalVars.RunInfo.IsVoV Then
                                v.VisualizeInterval = CInt(Values(2))
                                VDMMain.BarItemRefreshInterval.EditValue = v.VisualizeInterval
                            End If

                        Case "VisualizeSlideShow" '4.1.0.1
                            If Not GlobalVars.RunInfo.IsVoV Then
                                v.VisualizeSlideShow = Values(2)
                                VDMMain.ChkEnableSlideShow.Checked = v.VisualizeSlideShow
                            End If

                        Case "VisualizeSlideShowInterval" '4.1.0.1
                            If Not GlobalVars.RunInfo.IsVoV Then
                                v.VisualizeSlideShowInterval = CInt(Values(2))
                                VDMMain.BarItemSlideshowInterval.EditValue = v.VisualizeSlideShowInterval
                            End If

                        Case "RestoreBetweenSlides" '4.1.0.1
                            v.RestoreBetweenSlides = Values(2)
                            VDMMain.ChkRestoreBetweenSlides.Checked = v.RestoreBetweenSlides

                        Case "NativeSQL"
                            v.NativeSQL = Values(2)
                            VDMMain.ChkNativeSQL.Checked = v.NativeSQL

                        Case "UseTableAlias"
                            v.UseAliasInQuery = Values(2)
                            ' When CheckVersionForAlias returns True, the checkbox is forced on
                            ' whatever the file holds, while v.UseAliasInQuery keeps the stored
                            ' value.
                            If CheckVersionForAlias(v) Then
                                VDMMain.ChkUseTableAlias.Checked = True
                            Else
                                VDMMain.ChkUseTableAlias.Checked = v.UseAliasInQuery
                            End If

                        Case "AutoDetectACEDataTypes" '4.5.10.20
                            v.AutoDetectAceDataTypes = If(Values(2) = "True", True, False)
                            If VDMMain.ChkAutoDetectAceDataTypes IsNot Nothing Then
                                VDMMain.ChkAutoDetectAceDataTypes.Checked = v.AutoDetectAceDataTypes
                            End If

                        ' A ViewParameter line matches here and has no effect.
                        Case "ViewParameter"


                        Case "ViewConnection"
                            If Not ASForm Then
                                Dim sa As String = Values(2)

                                ' Two formats exist. When CheckVoVVersion accepts the view, the
                                ' value is view-connection joined by a hyphen; otherwise it is
                                ' view||connection. Either way, a new ConnectionProfile for the
                                ' view becomes GlobalVars.VDMConnectionProfile and is added to
                                ' v.ViewConnections.
                                If CheckVoVVersion(v) Then
                                    ' A value without a hyphen leaves no index 1, so
                                    ' VoVConnection(1) throws and the load ends.
                                    Dim VoVConnection As String() = Split(sa, "-", , CompareMethod.Text)
                                    sa = VoVConnection(1)
                                    GlobalVars.VDMConnectionProfile = New ConnectionProfile With {.View = VoVConnection(0)}
                                    VDMMain.GetConnectionProfile(sa)
                                    GlobalVars.VDMConnectionProfile.VoVConnection = VoVConnection(0) & "||" & VoVConnection(1)
                                    v.ViewConnectionList.Add(VoVConnection(0) & "||" & VoVConnection(1))
                                    v.ViewConnections.Add(GlobalVars.VDMConnectionProfile)
                                Else
                                    Dim cbs As String() = Split(sa, "||", , CompareMethod.Text)
                                    sa = cbs(1)
                                    GlobalVars.VDMConnectionProfile = New ConnectionProfile With {.View = cbs(0)}
                                    ' Database Files has its own handling. With a SQL database
                                    ' setting, it is created by SetMDSDBFileConnection when
                                    ' missing and reopened when closed; without one, an empty
                                    ' ConnectionSchema of that name is registered and selected.
                                    ' Any other name is resolved through GetConnectionProfile.
                                    If sa = "Database Files" Then
                                        If GlobalVars.VDMSettings.SQLDatabase <> "" Then
                                            If Not GlobalVars.AppConnections.Exists("Database Files") Then
                                                GlobalVars.AppConnections.SetMDSDBFileConnection()
                                            End If
                                            If GlobalVars.AppConnections.Closed("Database Files") Then
                                                GlobalVars.AppConnections.ReOpenConnection("Database Files")
                                            End If
                                        Else
                                            If Not GlobalVars.AppConnections.Exists("Database Files") Then
                                                Dim SqlConnection As New ConnectionSchema
                                                SqlConnection.ConnectionName = "Database Files"
                                                GlobalVars.AppConnections.AddConnection(SqlConnection)
                                                GlobalVars.AppConnections.SetConnection("Database Files")
                                            End If
                                        End If
                                    Else
                                        VDMMain.GetConnectionProfile(sa)
                                    End If
                                    ' The raw value, separators included, is kept both on the
                                    ' profile and in ViewConnectionList.
                                    GlobalVars.VDMConnectionProfile.VoVConnection = Values(2)
                                    v.ViewConnectionList.Add(Values(2))
                                    v.ViewConnections.Add(GlobalVars.VDMConnectionProfile)
                                End If

                            End If

                        Case "VoVGroupLevel"
                            v.VoVGroupLevel = CInt(Values(2))

                        Case "VoVOption"
                            v.VoVOption = Values(2)

                        Case "VoVJob"
                            VoVJobs.Add(Values(2))
                            ' A summary type is taken from a job line only when an earlier
                            ' VoVOption line has set BuildDataSet, so VoVOption must come before
                            ' the VoVJob lines.
                            If v.VoVOption = "BuildDataSet" And Values.Count > 3 Then
                                VoVSummaryType.Add(Values(3))
                            End If

                        Case "VoVSummaryType"
                            v.VoVSummaryType = Values(2)

                        Case "VoVConnection"
                            v.VoVViewSettings.Connection = Values(2)

                        Case "VoVType"
                            v.VoVViewSettings.Type = Values(2)

                        Case "VoVViewPath"
                            v.VoVViewSettings.ViewPath = Values(2)

                        Case "VoVViewName"
                            v.VoVViewSettings.ViewName = Values(2)

                        Case "VoVUnionAll"
                            v.VoVSettings.UnionAll = Values(2)

                        Case "MDXCube"
                            v.MDXCube = Values(2)

                        Case "NullValueText"
                            v.NullValueText = Values(2)
                            VDMMain.TxtNullValueText.Text = v.NullValueText

                        Case "TransposeDetail"
                            v.TransposeDetail = Values(2)
                            VDMMain.ChkTransposeDetail.Checked = v.TransposeDetail

                        Case "TransposeSummary"
                            v.TransposeSummary = Values(2)
                            VDMMain.ChkTransposeSummary.Checked = v.TransposeSummary


                        Case "VoVMergeColumns" '4.5.10.41
                            v.VoVSettings.MergeColumns = Values(2)

                        Case "ColumnOrder" '4.5.10.39
                            v.VoVColumnOrder.Add(Values(2))

                        Case "FormulaFields" '4.0.0.4
                            v.FormulaFields.Add(Values(2))

                        Case "GroupTotals" '4.0.0.7
                            Dim Cols As String() = Split(Values(2), ",", , CompareMethod.Text)
                            ' Each entry pairs the comma-split column names with the value at
                            ' index 3, so !!GroupTotals!!A,B!!X stores an ArrayList of {A, B} and
                            ' X. Any such line turns GroupTotals on.
                            Dim GTI As New ArrayList From {Cols, Values(3)}
                            v.GroupTotalsInfo.Add(GTI)
                            v.GroupTotals = True

                        Case "StartVoVView"
                            step1 = "StartVoVView"
                            i = i + 1
                            Dim TempVoVView As New ArrayList
                            ' An embedded view's lines are kept raw and parsed after the loop by
                            ' LoadViewFromArray. Its own !! lines are not read by this loop,
                            ' because i moves past them.
                            While VVDM.Item(i) <> "!!EndVoVView!!"
                                TempVoVView.Add(VVDM.Item(i))
                                i = i + 1
                            End While
                            VoVJobsInfo.Add(TempVoVView)
                            v.IsVoV = True

                    End Select
                End If


                ' This single increment per pass also steps over the end marker that a block
                ' handler stopped on.
                i = i + 1
            End While
            ' Reset before connections are checked; it is set True again only if this view
            ' switches on multiple-database mode below.
            GlobalVars.AppConnections.MDSLoadedByView = False

            ' For each connection name from RetrieveReportConnections: Database Files is created
            ' and opened when missing; any other name is added and opened when missing but a
            ' profile exists; a name without a profile is logged as a warning. An existing
            ' connection is left as it is.
            Dim SourceTables As List(Of String) = RetrieveReportConnections(v)
            Try
                Dim a As Integer = SourceTables.Count - 1
                For j As Integer = 0 To a
                    If SourceTables(j) <> "" Then
                        If SourceTables(j) = "Database Files" Then
                            If Not GlobalVars.AppConnections.Exists(SourceTables(j)) Then
                                GlobalVars.AppConnections.SetMDSDBFileConnection()
                                GlobalVars.AppConnections.OpenConnection(SourceTables(j))
                            End If
                        ElseIf Not GlobalVars.AppConnections.Exists(SourceTables(j)) AndAlso GlobalVars.AppConnections.ProfileExists(SourceTables(j)) Then
                            GlobalVars.AppConnections.AddConnection(SourceTables(j))
                            GlobalVars.AppConnections.OpenConnection(SourceTables(j))
                        ElseIf Not GlobalVars.AppConnections.ProfileExists(SourceTables(j)) Then
                            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Profile does not exist: " & SourceTables(j), False, "", "Warning", 6997, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                        End If
                    End If
                Next
            Catch ex As Exception
                ' Connection errors are only logged, and the load carries on with whatever
                ' connections did open.
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Error checking for MDS Conections: " & ex.Message, False, "", "Error", 33337, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            End Try



            ' More than one connection while multiple-database mode is off switches the mode on
            ' and records this through MDSLoadedByView. The connection labels, file tree and
            ' ribbon are reset only when WebAPISessionID is empty.
            If SourceTables.Count > 1 And GlobalVars.VDMSettings.MultipleDatabase = False Then
                GlobalVars.AppConnections.MDSLoadedByView = True
                GlobalVars.VDMSettings.MultipleDatabase = True

                If GlobalVars.WebAPISessionID = "" Then
                    VDMMain.lblConnected.Visibility = BarItemVisibility.Never
                    VDMMain.lblConnecting.Visibility = BarItemVisibility.Never
                    VDMMain.lblDisconnected.Visibility = BarItemVisibility.Never

                    VDMMain.tvFiles.Nodes.Clear()
                    VDMMain.PrepareToPopulateTablesAndFields()
                    VDMMain.RibbonControl.SelectedPage = VDMMain.homeRibbonPage

                    VDMMain.RibbonPageGroupTablesAndFields.Visible = True
                    VDMMain.RibbonPageGroupDataWarehouse.Visible = False
                End If
            End If

            ' Everything in this block needs the form, so a form-less load skips VoV job loading,
            ' table and field population, group rebuilding and the map check.
            If ASForm = False Then 'Need this because it uses the Lst Controls on the VDMMain FORM
                VDMMain.CmbVoVViews.Properties.Items.Clear()
                Dim count1 As Integer = VoVJobs.Count - 1
                For j As Integer = 0 To count1
                    Dim vovItem As New ImageListBoxItem
                    vovItem.ImageOptions.ImageIndex = 42
                    ' With BuildDataSet each job is loaded with VoV True: from its embedded lines
                    ' when there is one block per job, otherwise from its own file by a recursive
                    ' LoadView. A job without its own summary type takes the one from its VoVJob
                    ' line when every job supplied one, and the list item shows path_summarytype.
                    If v.VoVOption = "BuildDataSet" Then
                        If VoVJobsInfo.Count = VoVJobs.Count Then

                            Dim VoVView As ViewInfo = LoadViewFromArray(VoVJobs.Item(j), True, VoVJobsInfo.Item(j))
                            If VoVView.VoVSummaryType = "" And VoVSummaryType.Count = VoVJobs.Count Then
                                VoVView.VoVSummaryType = VoVSummaryType.Item(j)
                            End If
                            v.VoVJobs.Add(VoVView)
                            vovItem.Value = VoVJobs.Item(j) & "_" & VoVView.VoVSummaryType
                            VDMMain.lstReportFields.Items.Add(vovItem)
                        Else
                            Dim VoVView As ViewInfo = LoadView(VoVJobs.Item(j), True, False, Nothing)
                            If VoVView.VoVSummaryType = "" And VoVSummaryType.Count = VoVJobs.Count Then
                                VoVView.VoVSummaryType = VoVSummaryType.Item(j)
                            End If
                            v.VoVJobs.Add(VoVView)
                            vovItem.Value = VoVJobs.Item(j) & "_" & VoVView.VoVSummaryType
                            VDMMain.lstReportFields.Items.Add(vovItem)
                        End If

                    ElseIf v.VoVOption = "SingleSummary" Then
                        ' SingleSummary loads jobs the same way but lists only the file name. Any
                        ' other VoVOption loads no jobs.
                        If VoVJobsInfo.Count = VoVJobs.Count Then
                            v.VoVJobs.Add(LoadViewFromArray(VoVJobs.Item(j), True, VoVJobsInfo.Item(j)))
                            vovItem.Value = Path.GetFileName(VoVJobs.Item(j))
                            VDMMain.lstReportFields.Items.Add(vovItem)
                        Else
                            v.VoVJobs.Add(LoadView(VoVJobs.Item(j), True, False, Nothing))
                            vovItem.Value = Path.GetFileName(VoVJobs.Item(j))
                            VDMMain.lstReportFields.Items.Add(vovItem)
                        End If
                    End If
                Next

                ' Formula fields join the same list, after the VoV jobs.
                Dim j1 As Integer = v.FormulaFields.Count - 1
                For j As Integer = 0 To j1
                    VDMMain.lstReportFields.Items.Add(v.FormulaFields.Item(j))
                Next
                step1 = "Populate Tables"
                ' When CheckVersion returns True, table XML read from a StartTableInfo block is
                ' discarded and PopulateTables gets an empty DataSet.
                If CheckVersion(v) = True Then
                    d = New DataSet
                End If

                ' Only a top-level load repopulates the field list; a nested VoV load populates
                ' tables alone.
                If VoV = False Then

                    PopulateTables(v, d)
                    step1 = "Populate Field List"
                    GlobalVars.RepopulateFields(v, True)
                Else
                    PopulateTables(v, d)
                End If

                step1 = "Populate Groups"

                ' PopulateGroups gets the group fields, the date grouping label mapped during
                ' parsing and the stored index, and the group statement is then rebuilt from the
                ' result.
                PopulateGroups(v.GroupBy, DateGroupingOptions, v.DateGroupingIndex)
                VDMMain.CreateGroupStatement()


                ' A MemoryStream that was never written has capacity 0. For group, filter, summary
                ' or sorting XML the file did not carry, the stream is filled from the current
                ' tree list, which legacy lines may have populated. A stream loaded from the file
                ' is kept.
                If v.GroupInfo.Capacity = 0 Then
                    v.GroupInfo = New MemoryStream
                    VDMMain.TLGrouping.ExportToXml(v.GroupInfo)
                End If

                If v.FilterInfo.Capacity = 0 Then
                    v.FilterInfo = New MemoryStream
                    VDMMain.TLFilter.ExportToXml(v.FilterInfo)
                End If
                If v.SummaryInfo.Capacity = 0 Then
                    v.SummaryInfo = New MemoryStream
                    VDMMain.TLSummary.ExportToXml(v.SummaryInfo)
                End If
                If v.SortingInfo.Capacity = 0 Then
                    v.SortingInfo = New MemoryStream
                    VDMMain.TLSorting.ExportToXml(v.SortingInfo)
                End If

                ' When no GroupBy line was stored, group fields come from
                ' GlobalVars.VDMCSGroupedFieldsName. Orders.Region gives Region, dbo.Orders.Region
                ' gives its third part, and names with any other number of parts are skipped.
                If v.GroupBy.Count = 0 Then
                    Dim csf As Integer = GlobalVars.VDMCSGroupedFieldsName.Count - 1
                    For y As Integer = 0 To csf
                        Dim Fields As String() = Split(GlobalVars.VDMCSGroupedFieldsName.Item(y).Value, ".", , CompareMethod.Text)
                        Select Case Fields.Count
                            Case 2
                                v.GroupBy.Add(Fields(1))
                            Case 3
                                v.GroupBy.Add(Fields(2))
                        End Select
                    Next
                End If



                ' Cleared here on the form path; the handler clears it on failure.
                ProcessingVoVSingleView = False
                If VDMConnection IsNot Nothing Then
                    ' Publishes the table list built from SourceTables lines, after a
                    ' FromStatement line may have trimmed it.
                    GlobalVars.LastTableNames = VDMConnection.StrTableName
                End If


                step1 = "Map Type"
                ' A US map refreshes once state location and value are both set; a State map also
                ' needs city location. Any other map type leaves RefreshVDMMap alone.
                Select Case GlobalVars.VDMMapProperty.MapType
                    Case "US"
                        If GlobalVars.VDMMapProperty.StateLocation <> "" And GlobalVars.VDMMapProperty.Value <> "" Then
                            GlobalVars.RefreshVDMMap = True
                        End If

                    Case "State"
                        If GlobalVars.VDMMapProperty.StateLocation <> "" And GlobalVars.VDMMapProperty.CityLocation <> "" And GlobalVars.VDMMapProperty.Value <> "" Then
                            GlobalVars.RefreshVDMMap = True
                        End If

                End Select
            End If
            step1 = "GetParameters"

            step1 = "Expression/Formula Parameters"
            ' Runs for every load, with or without a form. Finished report parameters are gathered
            ' only when report lines were read.
            VDMMain.PopulateExpressionAndFormulaParameters(v)
            If v.FinishedReport.Count > 0 Then
                GlobalVars.GetFinishedReportParameters(v)
            End If

            step1 = "Matching Parameters"

            ' A view whose version prints as 0.0 has embedded expressions turned off, whatever its
            ' EmbedExpressions line said.
            If v.Version.ToString = "0.0" Then
                v.EmbedExpressions = False
                If Not ASForm Then VDMMain.chkEmbedExpressions.Checked = False
            End If

            step1 = "Creating Statement"
            ' The statement is rebuilt from the state just loaded, and an empty filter tree is
            ' then reset through ResetTLFilter(False).
            VDMMain.SetAndCreateStatement()
            If VDMMain.TLFilter.Nodes.Count = 0 Then VDMMain.ResetTLFilter(False)

            GlobalVars.UpdateOldDatabaseFunctionsFSGS(v)
            ' With a form, v.ReplaceNumericNulls is taken back from the checkbox, so the checkbox
            ' state overrides the file.
            If Not ASForm Then v.ReplaceNumericNulls = VDMMain.chkReplaceNumericNulls.Checked

            ' A view that names no connections is bound to the selected connection: every report
            ' field, MDS-linked field and report table receives its name.
            If SourceTables.Count = 0 Then
                For Each rf In v.ReportFields
                    rf.Connection = GlobalVars.AppConnections.SelectedConnection
                Next
                For Each rf In v.MDSLinkedFields
                    rf.Connection = GlobalVars.AppConnections.SelectedConnection
                Next
                For Each rt In v.ReportTables
                    rt.Connection = GlobalVars.AppConnections.SelectedConnection
                Next
            End If

            ' An MDX cube switches the form to the cube layout. DeepSeeEngaged is set, the field
            ' list is hidden, the linking, FSGS, view-of-views and summary navigation items are
            ' disabled, and the cube panels are shown and expanded. None of these calls checks
            ' ASForm.
            If v.MDXCube <> "" Then
                GlobalVars.AppConnections.DeepSeeEngaged = True
                VDMMain.lstReportFields.Visible = False

                VDMMain.nbiLinking.Enabled = False
                VDMMain.nbiFSGS.Enabled = False
                VDMMain.nbiViewOfViews.Enabled = False
                VDMMain.nbiSummary.Enabled = False

                VDMMain.SplitContainerDeepSee.Visible = True
                VDMMain.TLMDXFields.Visible = True

                VDMMain.SetCubeSizes()

                VDMMain.BtnSendToPivotTab.Visible = True
                VDMMain.TxtNullValueText.Visible = True
                VDMMain.LblNullValueText.Visible = True

                VDMMain.BtnSendToPivotTab.Visible = True
                VDMMain.TxtNullValueText.Visible = True
                VDMMain.LblNullValueText.Visible = True

                VDMMain.TLColumnGroups.ExpandAll()
                VDMMain.TLRowGroups.ExpandAll()
            End If

            ' Clears the checkbox only when no EmbedCommandTables line appeared at all; a line
            ' holding False has already cleared it when a form was loaded.
            If VoVEmbeddedCTs = False Then
                VDMMain.ChkEmbeddedCTs.Checked = False
            End If

            ' Marks success. This and the ViewOpening reset happen only when every step above
            ' finished without throwing.
            v.ViewOpenend = True
            GlobalVars.ViewOpening = False

        Catch ex As Exception
            ' On any failure, the flags raised for the load are lowered and the view is marked not
            ' opened, but the partly filled v is still returned.
            ProcessingVoVSingleView = False
            GlobalVars.ViewOpening = False
            v.ViewOpenend = False
            Dim Msg As String
            Msg = ex.Message
            ' Decrypting with a wrong key or IV produces this message, so a view encrypted under
            ' another company ID is reported in those terms instead.
            If Msg = "Padding is invalid and cannot be removed." Then
                Msg = "This view is encrypted and is not accessible for your Company ID: " & GlobalVars.VDMSettings.CompanyID & "."
            End If
            WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Unable to load View. Step: " & step1 & ". " & Msg, False, "", "Error", 3187, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            ' Scheduled runs only log the error; interactive runs also show it. The form is reset
            ' in both cases.
            If GlobalVars.RunInfo.Type <> "Scheduler" Then XtraMessageBox.Show("Unable to load View. Step: " & step1 & ". " & Msg, "Error")
            VDMMain.ResetForm()
        End Try

        ' Reached both on success and after a handled failure; ViewOpenend tells the two apart.
        Return v
    End Function
End Module
