' Saves a view as lines of "!!Tag!!value" text records, followed by binary and XML blocks, all
' appended to one file between "!!StartVoVView!!" and "!!EndVoVView!!". SaveViewFromVoV first
' writes every text record through one StreamWriter. That covers source tables, expressions,
' report fields, tables, links, chart and export settings, parameters and variable filters. It
' then switches between short StreamWriter writes of marker lines and FileStream appends of raw
' stream content and a DataSet's XML. Along the way it copies the view's table links into the
' selected connection's historical link list, which UpdateHistoricalLinking compacts and writes to
' a per-connection links file. Option Compare Text makes the module's string comparisons
' case-insensitive.
Option Compare Text

Imports CoreWCF
Imports DevExpress.Utils.Layout
Imports DevExpress.Utils.Serialization.Controls
Imports DevExpress.Utils.VisualEffects
Imports DevExpress.XtraCharts
Imports DevExpress.XtraCharts.Model
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPivotGrid.Data
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Xml.Serialization

Partial Module CustomView

    ''' <summary>
    ''' Appends one complete view record to FileName; the writer opens in append mode, so anything
    ''' already in the file stays ahead of the new record. Report must not be Nothing, and its
    ''' collections and stream properties are read as they stand. Any failure is logged and shown to
    ''' the user rather than rethrown.
    ''' </summary>
    Public Sub SaveViewFromVoV(ByVal Report As ViewInfo, ByVal FileName As String)
        Dim oW As System.IO.StreamWriter = Nothing
        Dim fsRS As System.IO.FileStream = Nothing
        Try
            ' This runs before any file is opened, so if it throws, the catch reports the error
            ' and nothing is written.
            ValidateNativeParameterSerialization(Report)
            Dim i As Integer
            ' Only the default view directory is created here; if FileName points to another
            ' folder, that folder must already exist or the next line throws.
            If System.IO.Directory.Exists(GlobalVars.VDMSettings.DefaultViewDirectory) = False Then
                System.IO.Directory.CreateDirectory(GlobalVars.VDMSettings.DefaultViewDirectory)
            End If
            oW = New System.IO.StreamWriter(FileName, True)
            Dim iCount As Integer = 0
            If Report.SourceTables.Count > 0 Then
                ' InStr returns the match position, and any non-zero position counts as True. When
                ' the last source table contains the marker (any case), the list is reversed in
                ' place, so the caller's ViewInfo keeps the new order: for example, {"A",
                ' "VDMMASTERDESK"} becomes {"VDMMASTERDESK", "A"} before the SourceTables records
                ' are written.
                If InStr(Report.SourceTables(Report.SourceTables.Count - 1), "VDMMASTERDESK", CompareMethod.Text) Then
                    'Reverse the order of the source Tables for MasterDesk
                    Report.SourceTables.Reverse()
                End If

            End If
            ' The start marker and version record come first, ahead of every other record.
            oW.Write("!!StartVoVView!!" & vbNewLine)
            oW.Write("!!Version!!" & GlobalVars.AppVersion.ToString() & vbCrLf)
            ' The settings object writes its own records through the same writer under the given
            ' tag, so they land between the version and the source tables.
            Report.FRDesignerBridgitSettings.WriteLine(oW, "FRDesignerBridgitSettings")
            For i = 0 To Report.SourceTables.Count - 1
                oW.Write("!!SourceTables!!" & Report.SourceTables(i) & vbNewLine)
            Next
            oW.Write("!!TableCount!!" & Report.TableCount & vbNewLine)
            ' The flag is always written; expression records follow only when it is True.
            oW.Write("!!EmbedExpressions!!" & Report.EmbedExpressions & vbNewLine)
            If Report.EmbedExpressions = True Then
                If Report.EmbededExpressions.Count > 0 Then
                    For i = 0 To Report.EmbededExpressions.Count - 1
                        Dim tExpression As VDMExpression = Report.EmbededExpressions.Item(i)
                        ' Six "!!"-separated positions: Name, DetailExpression, SummaryExpression,
                        ' Expression, DataType, then a trailing empty position.
                        oW.Write("!!Expression!!" & tExpression.Name & "!!" & tExpression.DetailExpression & "!!" & tExpression.SummaryExpression & "!!" & tExpression.Expression & "!!" & tExpression.DataType & "!!" & vbCrLf)
                    Next
                Else
                    ' Embedding is on but no expressions are held in memory, so they are loaded
                    ' from disk instead. Each field whose value contains "@VDMEX." (checked
                    ' upper-cased) is looked up as formulas directory + current database name +
                    ' "\" + name + ".vdmex". For a value "@VDMEX.Margin", the record is
                    ' "!!Expression!!Margin" with the file's first line appended directly, with no
                    ' separator.
                    For i = 0 To Report.ReportFields.Count - 1
                        If Report.ReportFields.Item(i).Value.ToString.ToUpper.Contains("@VDMEX.") Then
                            ' A missing file makes ReadAllLines throw, and an empty file makes
                            ' iInput(0) throw. Either way the save drops to the outer catch,
                            ' leaving a partly written record in the file.
                            Dim iInput As String() = System.IO.File.ReadAllLines(GlobalVars.VDMSettings.DefaultFormulasDirectory & GlobalVars.AppConnections.ReturnDatabase(GlobalVars.AppConnections.SelectedConnection) & "\" & Report.ReportFields.Item(i).Value.ToString.Replace("@VDMEX.", "") & ".vdmex")
                            oW.Write("!!Expression!!" & Report.ReportFields.Item(i).Value.ToString.Replace("@VDMEX.", "") & iInput(0) & vbCrLf)
                        End If
                    Next
                End If
            End If
            ' The number of distinct connections decides two record layouts: more than one selects
            ' the Export(True) field form and adds a Connection position to table records. Any
            ' connections at all enables the historical link update below.
            Dim sReportConnections As List(Of String) = RetrieveReportConnections(Report)
            If sReportConnections.Count > 1 Then
                For Each tReportField As ReportField In Report.ReportFields
                    oW.Write("!!ReportField!!" & tReportField.Export(True) & vbNewLine)
                Next
            Else
                For Each tReportField As ReportField In Report.ReportFields
                    oW.Write("!!ReportField!!" & tReportField.Export() & vbNewLine)
                Next
            End If
            ' The option is always written, but the filter texts themselves are written only when
            ' non-empty.
            oW.Write("!!AdvancedFilteringOption!!" & Report.AdvancedFilteringOption & vbNewLine)
            If Report.AdvancedFiltering <> "" Then
                ' CRLF pairs become "<br/>" so multi-line filter text stays on a single record
                ' line.
                oW.Write("!!AdvancedFiltering!!" & Report.AdvancedFiltering.Replace(vbCrLf, "<br/>") & vbNewLine)
            End If
            If Report.AdvancedFilteringPost <> "" Then
                oW.Write("!!AdvancedFilteringPost!!" & Report.AdvancedFilteringPost.Replace(vbCrLf, "<br/>") & vbNewLine)
            End If

            If sReportConnections.Count > 1 Then
                For i = 0 To Report.ReportTables.Count - 1
                    ' Eleven positions: TableName, TableAlias, TablePrefix, Top, Left, Height,
                    ' Width, Connection, CommandTable, CommandText, ReplaceFieldNames. CommandText
                    ' is normalized and has CRLF turned into "<br/>".
                    oW.Write("!!ReportTable!!" & Report.ReportTables.Item(i).TableName & "!!" & Report.ReportTables.Item(i).TableAlias & "!!" & Report.ReportTables.Item(i).TablePrefix & "!!" & Report.ReportTables.Item(i).Top & "!!" & Report.ReportTables.Item(i).Left & "!!" & Report.ReportTables.Item(i).Height & "!!" & Report.ReportTables.Item(i).Width & "!!" & Report.ReportTables.Item(i).Connection & "!!" & Report.ReportTables.Item(i).CommandTable & "!!" & AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(Report.ReportTables.Item(i).CommandText).Replace(vbCrLf, "<br/>") & "!!" & Report.ReportTables.Item(i).ReplaceFieldNames & vbNewLine)
                Next
            Else
                For i = 0 To Report.ReportTables.Count - 1
                    ' Single-connection layout: the same as the multi-connection record but
                    ' without Connection, so there are ten positions and CommandTable moves up to
                    ' the eighth.
                    oW.Write("!!ReportTable!!" & Report.ReportTables.Item(i).TableName & "!!" & Report.ReportTables.Item(i).TableAlias & "!!" & Report.ReportTables.Item(i).TablePrefix & "!!" & Report.ReportTables.Item(i).Top & "!!" & Report.ReportTables.Item(i).Left & "!!" & Report.ReportTables.Item(i).Height & "!!" & Report.ReportTables.Item(i).Width & "!!" & Report.ReportTables.Item(i).CommandTable & "!!" & AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(Report.ReportTables.Item(i).CommandText).Replace(vbCrLf, "<br/>") & "!!" & Report.ReportTables.Item(i).ReplaceFieldNames & vbNewLine)
                Next
            End If

            ' Links are written per source table, each with six positions: SourceTable,
            ' SourceField, DestinationTable, DestinationField, Type, Operand.
            For i = 0 To Report.VDMSourceTables.Count - 1
                For x = 0 To Report.VDMSourceTables.Item(i).Links.Count - 1
                    oW.Write("!!TableLink!!" & Report.VDMSourceTables.Item(i).Links.Item(x).SourceTable & "!!" & Report.VDMSourceTables.Item(i).Links.Item(x).SourceField & "!!" & Report.VDMSourceTables.Item(i).Links.Item(x).DestinationTable & "!!" & Report.VDMSourceTables.Item(i).Links.Item(x).DestinationField & "!!" & Report.VDMSourceTables.Item(i).Links.Item(x).Type & "!!" & Report.VDMSourceTables.Item(i).Links.Item(x).Operand & vbNewLine)
                Next
            Next
            ' These records are already written, so this step only changes the in-memory
            ' historical links of the selected connection. Every link of every source table is
            ' handed to AddOrReplaceHistoricalLink; the links file on disk is not touched here.
            If sReportConnections.Count > 0 Then
                'Update Historical Linking
                For i = 0 To Report.VDMSourceTables.Count - 1
                    For x = 0 To Report.VDMSourceTables.Item(i).Links.Count - 1
                        GlobalVars.AddOrReplaceHistoricalLink(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).HistoricalLinks, Report.VDMSourceTables.Item(i).Links.Item(x))
                    Next
                Next

            End If
            For i = 0 To Report.HiddenColumns.Count - 1
                oW.Write("!!HideColumn!!" & Report.HiddenColumns.Item(i).ToString() & vbNewLine)
            Next
            For i = 0 To Report.HiddenSummaryColumns.Count - 1
                oW.Write("!!HideSummaryColumn!!" & Report.HiddenSummaryColumns.Item(i).ToString() & vbNewLine)
            Next
            For i = 0 To Report.FormattingViewSpecific.Count - 1
                oW.Write("!!FormattingViewSpecific" & Report.FormattingViewSpecific.Item(i).ToString() & vbNewLine)
            Next
            ' The FromStatement record is written as a tag with no value.
            oW.Write("!!FromStatement!!" & vbNewLine)
            oW.Write("!!CSGrouping!!" & Report.CSGrouping & vbNewLine)
            oW.Write("!!CSSorting!!" & Report.CSSorting & vbNewLine)
            oW.Write("!!ReplaceNumericNulls!!" & Report.ReplaceNumericNulls & vbNewLine)
            oW.Write("!!ChartType!!" & Report.ChartType & vbNewLine)
            oW.Write("!!GraphValueType!!" & Report.GraphValueType & vbNewLine)
            oW.Write("!!ChartOption1!!" & Report.ChartOption1 & vbNewLine)
            oW.Write("!!ChartOption2!!" & Report.ChartOption2 & vbNewLine)
            oW.Write("!!ShowTrend!!" & Report.ShowTrend & vbNewLine)
            oW.Write("!!ChartTitle!!" & Report.ChartTitle & vbNewLine)
            oW.Write("!!SortByY!!" & Report.SortByY & vbNewLine)
            oW.Write("!!ShowAvg!!" & Report.ShowAvg & vbNewLine)
            oW.Write("!!Animate!!" & Report.Animate & vbNewLine)
            oW.Write("!!SmartLabels!!" & Report.SmartLabels & vbNewLine)
            ' The property is named _3D because a Visual Basic identifier cannot begin with a
            ' digit; the tag written is "3D".
            oW.Write("!!3D!!" & Report._3D & vbNewLine)
            oW.Write("!!Chart1ShowLegend!!" & Report.Chart1ShowLegend & vbNewLine)
            oW.Write("!!Chart1DateTime!!" & Report.Chart1DateTime & vbNewLine)
            oW.Write("!!Chart1ML1!!" & Report.Chart1ML1 & vbNewLine)
            oW.Write("!!Chart1ML2!!" & Report.Chart1ML2 & vbNewLine)
            oW.Write("!!Chart1ML3!!" & Report.Chart1ML3 & vbNewLine)
            oW.Write("!!Chart1ML4!!" & Report.Chart1ML4 & vbNewLine)
            oW.Write("!!Chart1ML5!!" & Report.Chart1ML5 & vbNewLine)
            oW.Write("!!Chart1BollingerBands!!" & Report.Chart1BollingerBands & vbNewLine)

            ' The second chart's settings repeat the first chart's set in the same order, with a
            ' "2" or "_2" suffix on each tag.
            oW.Write("!!ChartType2!!" & Report.ChartType2 & vbNewLine)
            oW.Write("!!GraphValueType2!!" & Report.GraphValueType2 & vbNewLine)
            oW.Write("!!ChartOption1_2!!" & Report.ChartOption1_2 & vbNewLine)
            oW.Write("!!ChartOption2_2!!" & Report.ChartOption2_2 & vbNewLine)
            oW.Write("!!ShowTrend2!!" & Report.ShowTrend2 & vbNewLine)
            oW.Write("!!ChartTitle2!!" & Report.ChartTitle2 & vbNewLine)
            oW.Write("!!SortByY2!!" & Report.SortByY2 & vbNewLine)
            oW.Write("!!ShowAvg2!!" & Report.ShowAvg2 & vbNewLine)
            oW.Write("!!Animate2!!" & Report.Animate2 & vbNewLine)
            oW.Write("!!SmartLabels2!!" & Report.SmartLabels2 & vbNewLine)
            oW.Write("!!3D2!!" & Report._3D2 & vbNewLine)
            oW.Write("!!Chart2ShowLegend!!" & Report.Chart2ShowLegend & vbNewLine)
            oW.Write("!!Chart2DateTime!!" & Report.Chart2DateTime & vbNewLine)
            oW.Write("!!Chart2ML1!!" & Report.Chart2ML1 & vbNewLine)
            oW.Write("!!Chart2ML2!!" & Report.Chart2ML2 & vbNewLine)
            oW.Write("!!Chart2ML3!!" & Report.Chart2ML3 & vbNewLine)
            oW.Write("!!Chart2ML4!!" & Report.Chart2ML4 & vbNewLine)
            oW.Write("!!Chart2ML5!!" & Report.Chart2ML5 & vbNewLine)
            oW.Write("!!Chart2BollingerBands!!" & Report.Chart2BollingerBands & vbNewLine)
            ' ChartAdvanced is always written as the constant True, whatever the view holds.
            oW.Write("!!ChartAdvanced!!True" & vbNewLine)
            oW.Write("!!ExportTitle!!" & Report.ExportTitle & vbNewLine)
            oW.Write("!!ExportSubTitle1!!" & Report.ExportSubTitle1 & vbNewLine)
            oW.Write("!!ExportSubTitle2!!" & Report.ExportSubTitle2 & vbNewLine)
            oW.Write("!!ExportImage!!" & Report.ExportImage & vbNewLine)
            oW.Write("!!ExportImageXAxis!!" & Report.ExportImageXAxis & vbNewLine)
            oW.Write("!!ExportImageYAxis!!" & Report.ExportImageYAxis & vbNewLine)
            oW.Write("!!ExportImageHeight!!" & Report.ExportImageHeight & vbNewLine)
            oW.Write("!!ExportImageWidth!!" & Report.ExportImageWidth & vbNewLine)
            oW.Write("!!ExportTitleLocation!!" & Report.ExportTitleLocation & vbNewLine)
            oW.Write("!!ExportFirstRow!!" & Report.ExportFirstRow & vbNewLine)
            oW.Write("!!ExportAlternateRowColor!!" & Report.ExportAlternateRowColor & vbNewLine)
            oW.Write("!!DateGroupingOptions!!" & Report.DateGroupingOptions & vbNewLine)
            oW.Write("!!DateGroupingIndex!!" & Report.DateGroupingIndex & vbNewLine)
            oW.Write("!!SummaryOnlyView!!" & Report.SummaryOnlyView & vbNewLine)
            oW.Write("!!SelectDistinct!!" & Report.SelectDistinct & vbNewLine)
            ' AdvancedDetails is always written, even when empty, after SQL character
            ' normalization and CRLF-to-"<br/>" conversion.
            oW.Write("!!AdvancedDetails!!" & AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(Report.AdvancedDetails).Replace(vbCrLf, "<br/>") & vbNewLine)
            oW.Write("!!UseAdvancedQuery!!" & Report.UseAdvancedQuery & vbNewLine)
            oW.Write("!!AutoDetectACEDataTypes!!" & Report.AutoDetectAceDataTypes & vbNewLine)
            oW.Write("!!INORDER!!" & Report.INORDER & vbNewLine)
            oW.Write("!!CityLocation!!" & Report.CityLocation & vbNewLine)
            oW.Write("!!StateLocation!!" & Report.StateLocation & vbNewLine)
            oW.Write("!!ShowDetail!!" & Report.ShowDetail & vbNewLine)
            oW.Write("!!Value!!" & Report.Value & vbNewLine)
            oW.Write("!!FinishedReportDataTable!!" & Report.FinishedReportDatatable & vbNewLine)
            oW.Write("!!SummaryPivotTable!!" & Report.SummaryPivotTable & vbNewLine)
            oW.Write("!!ExpandableGroups!!" & Report.ExpandableGroups & vbNewLine)
            oW.Write("!!VisualizeAutoRefresh!!" & Report.VisualizeAutoRefresh & vbNewLine)
            oW.Write("!!VisualizeInterval!!" & Report.VisualizeInterval & vbNewLine)
            oW.Write("!!VisualizeSlideShow!!" & Report.VisualizeSlideShow & vbNewLine)
            oW.Write("!!VisualizeSlideShowInterval!!" & Report.VisualizeSlideShowInterval & vbNewLine)
            oW.Write("!!RestoreBetweenSlides!!" & Report.RestoreBetweenSlides & vbNewLine)
            oW.Write("!!NativeSQL!!" & Report.NativeSQL & vbNewLine)
            oW.Write("!!UseTableAlias!!" & Report.UseAliasInQuery & vbNewLine)
            oW.Write("!!DefaultControl!!" & Report.DefaultControl & vbNewLine)
            oW.Write("!!VoVSummaryType!!" & Report.VoVSummaryType & vbNewLine)
            ' The first four VoV records come from VoVViewSettings, and the union flag comes from
            ' the separate VoVSettings object.
            oW.Write("!!VoVConnection!!" & Report.VoVViewSettings.Connection & vbNewLine)
            oW.Write("!!VoVType!!" & Report.VoVViewSettings.Type & vbNewLine)
            oW.Write("!!VoVViewPath!!" & Report.VoVViewSettings.ViewPath & vbNewLine)
            oW.Write("!!VoVViewName!!" & Report.VoVViewSettings.ViewName & vbNewLine)
            oW.Write("!!VoVUnionAll!!" & Report.VoVSettings.UnionAll & vbNewLine)
            oW.Write("!!MDXCube!!" & Report.MDXCube & vbNewLine)
            oW.Write("!!NullValueText!!" & Report.NullValueText & vbNewLine)
            oW.Write("!!TransposeDetail!!" & Report.TransposeDetail & vbNewLine)
            oW.Write("!!TransposeSummary!!" & Report.TransposeSummary & vbNewLine)
            ' Nothing entries in the parameter list are skipped, so the number of Parameter
            ' records can be lower than Parameters.Count.
            For i = 0 To Report.Parameters.Count - 1
                Dim tparam As ViewParameter = Report.Parameters.Item(i)
                Dim sValueList As String = ""
                If Not tparam Is Nothing Then
                    'Save the value list
                    For x = 0 To tparam.ValueList.Count - 1
                        ' Value list items become "value||description" pairs joined by commas,
                        ' with no comma after the last one. Items (1, "One") and (2, "Two") give
                        ' "1||One,2||Two", and an empty list gives "".
                        If x = tparam.ValueList.Count - 1 Then
                            sValueList &= tparam.ValueList.Item(x).Value & "||" & tparam.ValueList.Item(x).Description
                        Else
                            sValueList &= tparam.ValueList.Item(x).Value & "||" & tparam.ValueList.Item(x).Description & ","
                        End If
                    Next
                    ' There are 34 positional fields, so adding a field anywhere but the end
                    ' shifts every later position. The default value, dynamic query, enabled-by
                    ' expression and the three query-override texts go through EncodeText so they
                    ' cannot break the "!!" layout. The default value is SQL-normalized only when
                    ' DynamicDefaultValue is True.
                    oW.Write("!!Parameter!!" & tparam.Name & "!!" & tparam.Type & "!!" & tparam.Dynamic & "!!" & NativeViewParameterRecords.EncodeText(If(tparam.DynamicDefaultValue, AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(tparam.DefaultValue), tparam.DefaultValue)) & "!!" & sValueList & "!!" & NativeViewParameterRecords.EncodeText(AdvancedQuerySqlNormalizer.NormalizeSavedSqlCharacters(tparam.DynamicQuery)) & "!!" & tparam.DataType & "!!" & tparam.ObjectIdentifier & "!!" & tparam.Description & "!!" & tparam.PromptPage & "!!" & tparam.Order & "!!" & tparam.Enabled & "!!" & tparam.VariableFilter & "!!" & tparam.AllowSuppressSQL & "!!" & tparam.SQLStatement & "!!" & tparam.SuppressValue & "!!" & tparam.Required & "!!" & tparam.EnabledByParameter & "!!" & tparam.ParameterValue & "!!" & tparam.DialogType & "!!" & tparam.DateTimePickerType & "!!" & tparam.DateFormat & "!!" & tparam.TimeFormat & "!!" & tparam.DefaultQueryValue & "!!" & tparam.ResetOnSearch & "!!" & tparam.DynamicDefaultValue & "!!" & NativeViewParameterRecords.EncodeText(tparam.EnabledByExpression) & "!!" & tparam.RestrictList & "!!" & tparam.QueryOverride_Enabled & "!!" & tparam.QueryOverride_Dynamic & "!!" & NativeViewParameterRecords.EncodeText(tparam.QueryOverride_Value) & "!!" & NativeViewParameterRecords.EncodeText(tparam.QueryOverride_ParameterOverride) & "!!" & NativeViewParameterRecords.EncodeText(tparam.QueryOverride_ParameterOverrideValue) & "!!" & tparam.UseQueryDefaultValueForScheduling & vbNewLine)
                End If
            Next

            ' Current parameter values are stored only when the global save-with-data switch is
            ' on, as name and value pairs after all Parameter records.
            If GlobalVars.SaveViewWithData = True Then
                For i = 0 To Report.Parameters.Count - 1
                    Dim tparam As ViewParameter = Report.Parameters.Item(i)
                    If Not tparam Is Nothing Then
                        oW.Write("!!ParameterValue!!" & tparam.Name & "!!" & tparam.Value & vbNewLine)
                    End If
                Next
            End If

            For i = 0 To Report.VariableFilters.Count - 1
                ' Statements are encoded like parameter texts, because they may contain the "!!"
                ' separator or line breaks.
                oW.Write("!!VariableFilter!!" & Report.VariableFilters.Item(i).Name & "!!" & NativeViewParameterRecords.EncodeText(Report.VariableFilters.Item(i).Statement) & vbNewLine)
            Next
            ' This is the last plain text record. From here on, each section is a start marker,
            ' raw content and an end marker.
            oW.Write("!!NumberOfParameterPages!!" & Report.NumberOfParameterPages & vbCrLf)
            ' The writer is closed, which flushes it, before any FileStream appends to the same
            ' file. This keeps the text ahead of the binary blocks and avoids two open handles on
            ' the file.
            oW.Close()
            fsRS = New System.IO.FileStream(FileName, System.IO.FileMode.Append) ' create File Stream object to store the file
            fsRS.Close()
            oW = New System.IO.StreamWriter(FileName, True)
            ' Each block follows one pattern: the start marker goes through a fresh writer that is
            ' closed at once, and the content goes through a FileStream in Append mode.
            oW.Write("!!StartDVGDetails!!" & vbNewLine)
            oW.Close()

            fsRS = New System.IO.FileStream(FileName, System.IO.FileMode.Append) ' create File Stream object to store the file
            Try
                ' Errors while copying the details stream are swallowed, so the start and end
                ' markers are still written with little or nothing between them.
                Report.DVGDetails.WriteTo(fsRS)
            Catch ex As Exception

            End Try

            fsRS.Close()
            oW = New System.IO.StreamWriter(FileName, True)
            ' The leading CRLF puts the end marker on its own line, because the raw content before
            ' it need not end with a line break.
            oW.Write(vbCrLf & "!!EndDVGDetails!!" & vbNewLine)
            oW.Close()

            oW = New System.IO.StreamWriter(FileName, True)
            oW.Write("!!StartDVGSummary!!" & vbNewLine)
            oW.Close()

            fsRS = New System.IO.FileStream(FileName, System.IO.FileMode.Append) ' create File Stream object to store the file
            Try
                ' Summary grid content gets the same swallowed-error handling as the details
                ' block.
                Report.DVGSummary.WriteTo(fsRS)
            Catch ex As Exception

            End Try

            fsRS.Close()
            oW = New System.IO.StreamWriter(FileName, True)
            oW.Write(vbCrLf & "!!EndDVGSummary!!" & vbNewLine)
            oW.Close()

            oW = New System.IO.StreamWriter(FileName, True)
            oW.Write("!!StartFilterInfo!!" & vbNewLine)
            oW.Close()
            fsRS = New System.IO.FileStream(FileName, System.IO.FileMode.Append) ' create File Stream object to store the file
            Try
                ' Filter content is also copied with errors swallowed.
                Report.FilterInfo.WriteTo(fsRS)
            Catch ex As Exception

            End Try

            fsRS.Close()

            oW = New System.IO.StreamWriter(FileName, True)
            oW.Write(vbCrLf & "!!EndFilterInfo!!" & vbNewLine)
            oW.Close()

            oW = New System.IO.StreamWriter(FileName, True)
            oW.Write("!!StartGroupInfo!!" & vbNewLine)
            oW.Close()
            fsRS = New System.IO.FileStream(FileName, System.IO.FileMode.Append) ' create File Stream object to store the file
            ' Unlike the three blocks above, a failure here is not caught locally. The save jumps
            ' to the outer catch, and the file ends after "!!StartGroupInfo!!" without the later
            ' sections or the end marker.
            Report.GroupInfo.WriteTo(fsRS)
            fsRS.Close()

            oW = New System.IO.StreamWriter(FileName, True)
            oW.Write(vbCrLf & "!!EndGroupInfo!!" & vbNewLine)
            oW.Close()

            oW = New System.IO.StreamWriter(FileName, True)
            oW.Write("!!StartSummaryInfo!!" & vbNewLine)
            oW.Close()
            fsRS = New System.IO.FileStream(FileName, System.IO.FileMode.Append) ' create File Stream object to store the file
            ' Summary info is copied without a local catch, just like the group block.
            Report.SummaryInfo.WriteTo(fsRS)
            fsRS.Close()

            oW = New System.IO.StreamWriter(FileName, True)
            oW.Write(vbCrLf & "!!EndSummaryInfo!!" & vbNewLine)
            oW.Close()

            oW = New System.IO.StreamWriter(FileName, True)
            oW.Write("!!StartSortingInfo!!" & vbNewLine)
            oW.Close()
            fsRS = New System.IO.FileStream(FileName, System.IO.FileMode.Append) ' create File Stream object to store the file
            ' Sorting info is the last raw stream block and is also unguarded.
            Report.SortingInfo.WriteTo(fsRS)
            fsRS.Close()

            oW = New System.IO.StreamWriter(FileName, True)
            oW.Write(vbCrLf & "!!EndSortingInfo!!" & vbNewLine)
            oW.Close()

            'Store the Table Info
            Dim finalds As DataSet = PrepViewReportTables(Report)

            ' The DataSet from PrepViewReportTables is built before the marker is written, so a
            ' failure there leaves the file ending after the sorting block.
            oW = New System.IO.StreamWriter(FileName, True)
            oW.Write("!!StartTableInfo!!" & vbNewLine)
            oW.Close()

            fsRS = New System.IO.FileStream(FileName, System.IO.FileMode.Append) ' create File Stream object to store the file
            ' WriteSchema puts the table structure and column types in front of the rows, so the
            ' tables can be rebuilt from this XML block alone.
            finalds.WriteXml(fsRS, System.Data.XmlWriteMode.WriteSchema)
            fsRS.Close()

            oW = New System.IO.StreamWriter(FileName, True)
            oW.Write(vbCrLf & "!!EndTableInfo!!" & vbNewLine)
            ' The closing marker is written only if every earlier step succeeded.
            oW.Write("!!EndVoVView!!" & vbNewLine)
            oW.Close()

        Catch ex As Exception
            ' The view name for the log falls back to "" when RunInfo or its View is Nothing.
            ' Whatever was appended before the failure stays in the file.
            GlobalVars.WriteLog(GlobalVars.ProcessID, If(GlobalVars.RunInfo?.View?.ViewName, ""), "Error saving View: " & ex.Message, False, "", "Error", 3180, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            XtraMessageBox.Show("Error saving View: " & ex.Message, "Error")
        Finally
            ' On success both objects are already closed, and calling Dispose after Close does no
            ' harm. On failure this releases whichever handle was open at the time.
            If oW IsNot Nothing Then oW.Dispose()
            If fsRS IsNot Nothing Then fsRS.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Rewrites the selected connection's links file from its in-memory historical links after
    ''' compacting them. The StreamWriter is opened without append, so the file is replaced each
    ''' time. Each record has five positions (no Operand, unlike the view's TableLink records), and
    ''' any exception is swallowed silently.
    ''' </summary>
    Private Sub UpdateHistoricalLinking()
        Try
            'Save the Historical Linking File
            GlobalVars.CompactHistoricalLinks(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).HistoricalLinks)
            ' The file path is the linking directory + the selected connection + "_Links.vdmlk".
            Dim oWriter As New System.IO.StreamWriter(GlobalVars.VDMSettings.LinkingDirectory & GlobalVars.AppConnections.SelectedConnection & "_Links.vdmlk")
            Dim i As Integer
            ' The collection is looked up again on every pass, so each write reflects the list as
            ' it stood after compaction.
            For i = 0 To GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).HistoricalLinks.Count - 1
                oWriter.Write("!!TableLink!!" & GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).HistoricalLinks.Item(i).SourceTable & "!!" & GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).HistoricalLinks.Item(i).SourceField & "!!" & GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).HistoricalLinks.Item(i).DestinationTable & "!!" & GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).HistoricalLinks.Item(i).DestinationField & "!!" & GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection).HistoricalLinks.Item(i).Type & vbNewLine)
            Next
            oWriter.Close()
        Catch ex As Exception

        End Try
    End Sub

End Module
