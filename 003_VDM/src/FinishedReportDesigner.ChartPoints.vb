' Generates scripted chart points for XtraReports charts. Configure validates each series
' definition and writes a Base64 JSON specification and a generated C# BeforePrint handler into
' the report's script source. It also clears the series' own data bindings. At print time that
' handler calls Apply, which decodes the same specification, filters the bound table rows, groups
' them by argument (optionally binned by BinDate) and aggregates each group into series points.
' ReadSpecification and Configure both find the script block through the prefix built from
' HandlerName. Option Compare Text makes every string =, <> and Select Case comparison below
' case-insensitive.
Option Compare Text

Imports System.Globalization
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Runtime.CompilerServices
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraCharts
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.Parameters

''' <summary>
''' Holds only shared members; the private constructor below prevents instances.
''' </summary>
Public NotInheritable Class FinishedReportDesignerChartPoints
    ''' <summary>
    ''' Per-chart counter of completed Apply runs.
    ''' </summary>
    Private Class RenderStatus
        Public Count As Integer
    End Class

    ''' <summary>
    ''' ConditionalWeakTable keys do not keep a chart alive, so a counter disappears with its chart;
    ''' ResetRenderStatus drops it explicitly, and CompletedRenderCount reports 0 when no entry
    ''' exists.
    ''' </summary>
    Private Shared ReadOnly renderStatuses As New ConditionalWeakTable(Of XRChart, RenderStatus)()
    Friend Shared Sub ResetRenderStatus(chart As XRChart)
        renderStatuses.Remove(chart)
    End Sub

    Friend Shared Function CompletedRenderCount(chart As XRChart) As Integer
        Dim status As RenderStatus = Nothing
        If Not renderStatuses.TryGetValue(chart, status) Then Return 0
        Return status.Count
    End Function

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Derives a C# identifier from the chart's UTF-8 name through the Net48 helpers, cut to 16
    ''' characters. The same chart name always yields the same handler name and marker prefix, while
    ''' renaming the chart leads to a different one.
    ''' </summary>
    Private Shared Function HandlerName(chart As XRChart) As String
        Return "__BridgitPoints_" &
            Net48.ToHexString(Net48.HashData(Text.Encoding.UTF8.GetBytes(chart.Name))).Substring(0, 16)
    End Function
    Public Shared Function ReadSpecification(chart As XRChart) As Specification
        Dim pointsHandlerName = HandlerName(chart)
        ' A chart whose BeforePrint handler is not the generated one counts as unconfigured and
        ' yields Nothing, even if an old script block still exists; the comparison ignores case.
        If chart.Scripts.OnBeforePrint <> pointsHandlerName Then Return Nothing

        Dim prefix = "// " & pointsHandlerName & ":"
        ' The marker is the line beginning with the comment prefix; everything after the colon on
        ' that line is the Base64-encoded JSON specification.
        Dim marker = If(CType(chart.Report, XtraReport).ScriptsSource, "").Split({vbCrLf, vbLf}, StringSplitOptions.None).FirstOrDefault(Function(line) line.StartsWith(prefix, StringComparison.Ordinal))
        ' The handler is installed but its specification line is gone, so the configuration cannot
        ' be read back.
        If marker Is Nothing Then Throw New InvalidOperationException("The chart's declarative script specification is missing.")
        Return JsonSerializer.Deserialize(Of Specification)(Convert.FromBase64String(marker.Substring(prefix.Length)))
    End Function
    Friend Shared Sub Configure(report As XtraReport, chart As XRChart, operation As FinishedReportDesignerOperation)
        Dim pointsHandlerName = HandlerName(chart)
        Dim priorSpecification = ReadSpecification(chart)
        ' On reconfiguration the handler that was present before the first Configure is taken from
        ' the stored specification, not from OnBeforePrint (which is now the generated handler),
        ' so the generated handler never ends up chaining to itself.
        Dim priorHandler = If(priorSpecification Is Nothing, chart.Scripts.OnBeforePrint, priorSpecification.priorHandler)
        Dim prefix = "// " & pointsHandlerName & ":"
        Dim suffix = "// END " & pointsHandlerName
        Dim script = If(report.ScriptsSource, "")
        ' Any earlier generated block, from the marker prefix through the END comment, is removed
        ' so the script holds at most one block for this chart after the append below.
        Dim start = script.IndexOf(prefix, StringComparison.Ordinal)
        If start >= 0 Then
            Dim finish = script.IndexOf(suffix, start, StringComparison.Ordinal)
            If finish < 0 Then Throw New InvalidOperationException("The chart's script block is incomplete.")
            script = script.Remove(start, finish + suffix.Length - start)
        End If

        ' Switching back to native rendering restores the original handler and the script without
        ' the block, but only when a scripted configuration existed; otherwise nothing is touched.
        If operation.chartRendering = "native" Then
            If priorSpecification IsNot Nothing Then
                chart.Scripts.OnBeforePrint = priorHandler
                report.ScriptsSource = script
            End If
            Return
        End If
        ' The generated handler is C#, so a report in another script language is rejected rather
        ' than converted.
        If report.ScriptLanguage.ToString <> "CSharp" Then Throw New InvalidOperationException("scripted_points currently requires the report's existing CSharp script language; its language will not be changed.")
        ' The prior handler name is spliced into generated C# as a call, so only a plain
        ' identifier is accepted.
        If Not String.IsNullOrEmpty(priorHandler) AndAlso Not Regex.IsMatch(priorHandler, "^[A-Za-z_][A-Za-z0-9_]*$") Then Throw New InvalidOperationException("The existing chart script handler cannot be safely preserved.")
        For Each selectedSeries As FinishedReportDesignerChartSeries In operation.series
            ' SummaryName throws for any unsupported aggregate before the field count is checked.
            Dim selectedSummaryFunction = SummaryName(selectedSeries.summaryFunction)
            ' Accepted shapes are exactly one value field with any supported aggregate, or zero
            ' value fields with COUNT(); COUNT() with one field also passes.
            If selectedSeries.valueFields.Count <> 1 Then
                If selectedSummaryFunction <> "COUNT" OrElse selectedSeries.valueFields.Count <> 0 Then
                    Throw New InvalidOperationException("scripted_points supports one numeric value field or COUNT() without a measure.")
                End If
            End If
            ' Called only for validation: BinDate throws for an unknown unit or a non-positive
            ' multiplier, so bad time grains fail here rather than at print time.
            If Not String.IsNullOrWhiteSpace(selectedSeries.dateTimeMeasureUnit) Then BinDate(Date.MinValue, selectedSeries.dateTimeMeasureUnit, selectedSeries.dateTimeMeasureUnitMultiplier)
            Dim selectedSummaryMatch = Regex.Match(selectedSeries.summaryFunction, "\[([^\]]+)\]")
            ' Both names are unqualified against the chart's data member first, so with data
            ' member "Orders", SUM([Orders.Amount]) matches the value field "Amount". COUNT() has
            ' no bracketed field and skips this check.
            If selectedSummaryMatch.Success AndAlso Unqualify(chart.DataMember, selectedSummaryMatch.Groups(1).Value) <> Unqualify(chart.DataMember, selectedSeries.valueFields(0)) Then Throw New InvalidOperationException("The scripted chart aggregate must reference its declared value field.")
        Next

        ' Version 2 turns on date binning and continuous X-axis scale modes in Apply; a
        ' specification without a version field deserializes as version 1.
        Dim spec = Convert.ToBase64String(JsonSerializer.SerializeToUtf8Bytes(New Specification With {.version = 2, .dataMember = chart.DataMember, .priorHandler = priorHandler, .series = operation.series}))
        ' Base64 text contains only letters, digits, '+', '/' and '=', so it can be placed inside
        ' a C# string literal and after the marker comment without escaping. The generated handler
        ' runs any prior handler first, then calls Apply through reflection in the loaded BRATAREX
        ' assembly, and throws if that assembly is not loaded.
        Dim generatedHandler = prefix & spec & vbLf & "private void " & pointsHandlerName & "(object sender, System.ComponentModel.CancelEventArgs e) {" & vbLf &
            If(String.IsNullOrEmpty(priorHandler), "", priorHandler & "(sender, e);" & vbLf) &
            "foreach (System.Reflection.Assembly assembly in System.AppDomain.CurrentDomain.GetAssemblies()) {" & vbLf &
            "if (assembly.GetName().Name != ""BRATAREX"") continue;" & vbLf &
            "System.Type helper = assembly.GetType(""FinishedReportDesignerChartPoints"", true);" & vbLf &
            "helper.GetMethod(""Apply"").Invoke(null, new object[] { sender, """ & spec & """ }); return; }" & vbLf &
            "throw new System.InvalidOperationException(""VDM chart rendering support is unavailable.""); }" & vbLf &
            suffix
        report.ScriptsSource = script & vbLf & generatedHandler & vbLf
        ' OnBeforePrint is pointed at the new handler only after the script that defines it has
        ' been written.
        chart.Scripts.OnBeforePrint = pointsHandlerName
        FinishedReportDesignerChartRenderScope.ForReport(report)
        ' The designer series lose their argument, value and filter bindings and get the summary
        ' functions of a fresh default series, so the chart's own binding and aggregation no
        ' longer act on these series.
        For Each designerSeries As Series In chart.Series
            designerSeries.ArgumentDataMember = ""
            designerSeries.ValueDataMembers.Clear()
            designerSeries.FilterString = ""
            Dim defaults As New Series("defaults", ViewType.Line)
            designerSeries.QualitativeSummaryOptions.SummaryFunction = defaults.QualitativeSummaryOptions.SummaryFunction
            designerSeries.NumericSummaryOptions.SummaryFunction = defaults.NumericSummaryOptions.SummaryFunction
            designerSeries.DateTimeSummaryOptions.SummaryFunction = defaults.DateTimeSummaryOptions.SummaryFunction
            designerSeries.TimeSpanSummaryOptions.SummaryFunction = defaults.TimeSpanSummaryOptions.SummaryFunction
        Next
    End Sub

    ''' <summary>
    ''' Returns the upper-cased aggregate name for SUM, AVERAGE, AVG, MIN or MAX applied to one
    ''' bracketed field, in any letter case, or COUNT for COUNT(). For example, "sum([Amount])"
    ''' gives "SUM". Any other expression throws.
    ''' </summary>
    Private Shared Function SummaryName(expression As String) As String
        Dim match = Regex.Match(If(expression, ""), "^(SUM|AVERAGE|AVG|MIN|MAX)\(\[([^\]]+)\]\)$", RegexOptions.IgnoreCase)
        If match.Success Then Return match.Groups(1).Value.ToUpperInvariant()
        If String.Equals(expression, "COUNT()", StringComparison.OrdinalIgnoreCase) Then Return "COUNT"
        Throw New InvalidOperationException("scripted_points requires SUM([field]), AVERAGE([field]), MIN([field]), MAX([field]), or COUNT().")
    End Function

    ''' <summary>
    ''' Runs from the generated BeforePrint handler with the chart as sender and the Base64
    ''' specification as payload. Specification series are paired with chart series by position.
    ''' </summary>
    Public Shared Sub Apply(sender As Object, payload As String)
        Dim chart = TryCast(sender, XRChart)
        If chart Is Nothing Then Throw New InvalidOperationException("The chart script requires an XRChart.")

        Dim spec = JsonSerializer.Deserialize(Of Specification)(Convert.FromBase64String(payload))
        Dim report = CType(chart.Report, XtraReport)
        Dim scope = FinishedReportDesignerChartRenderScope.ForReport(report)
        For index = 0 To spec.series.Count - 1
            Dim definition = spec.series(index)
            Dim designerSeries = chart.Series(index)
            ' The data source is taken from the series first, then the chart, then the report.
            Dim table = FinishedReportDesignerNativeBuilder.ResolveBoundTable(If(designerSeries.DataSource, If(chart.DataSource, report.DataSource)), spec.dataMember)
            If table Is Nothing Then Throw New InvalidOperationException("The assigned query table is unavailable for chart rendering.")
            Dim argumentField = Unqualify(spec.dataMember, definition.argumentField)
            Dim valueField = If(definition.valueFields.Count = 0, "", Unqualify(spec.dataMember, definition.valueFields.Single()))
            Dim selection = If(String.IsNullOrWhiteSpace(definition.filterExpression), Nothing, CriteriaOperator.Parse(definition.filterExpression))
            If selection IsNot Nothing Then BindParameters(selection, chart, New HashSet(Of CriteriaOperator)())
            ' Only the argument, the value field (when present) and the properties the filter
            ' references are requested from the render scope.
            Dim requiredProperties As IEnumerable(Of String) = If(valueField = "", {argumentField}, {argumentField, valueField})
            If selection IsNot Nothing Then requiredProperties = requiredProperties.Concat(FinishedReportDesignerValidator.ReferencedProperties(selection, New HashSet(Of CriteriaOperator)(), False))
            Dim rows = scope.Rows(report, table, spec.dataMember, requiredProperties)
            ' The chart parameters' names and current values are serialized into a string.
            ' Together with the filter text, this string is passed to SelectRows, so the argument
            ' differs whenever any parameter value or the filter text changes.
            Dim parametersKey = JsonSerializer.Serialize(chart.Parameters.Cast(Of XRControlParameter)().Select(Function(controlParameter) New With {.Name = controlParameter.Name, .Value = If(controlParameter.Parameter IsNot Nothing, controlParameter.Parameter.Value, chart.Report.GetCurrentColumnValue(Unqualify(spec.dataMember, controlParameter.DataMember)))}).ToArray())
            Dim selectedRows = scope.SelectRows(rows, selection, definition.filterExpression & "|" & parametersKey)
            Dim summaryFunction = SummaryName(definition.summaryFunction)
            Dim groups As New Dictionary(Of Object, AggregateState)()
            For Each row In selectedRows
                ' Rows with a null argument are ignored entirely, including by COUNT.
                If row.Row.IsNull(argumentField) Then Continue For
                Dim key = row(argumentField)
                ' With a version 2 specification and a time grain, date arguments are replaced by
                ' the start of their bin, so rows within one bin share a group.
                If spec.version >= 2 AndAlso TypeOf key Is System.DateTime AndAlso Not String.IsNullOrWhiteSpace(definition.dateTimeMeasureUnit) Then
                    key = BinDate(CDate(key), definition.dateTimeMeasureUnit, definition.dateTimeMeasureUnitMultiplier)
                End If
                Dim state As AggregateState = Nothing
                If Not groups.TryGetValue(key, state) Then
                    state = New AggregateState()
                    groups.Add(key, state)
                End If
                ' Rows counts every row in the group, while Values counts only non-null measures.
                ' For the measures 4, null and 8, the group has Rows 3, Values 2 and Sum 12, which
                ' gives COUNT 3 and AVERAGE 6.
                state.Rows += 1
                If summaryFunction <> "COUNT" AndAlso Not row.Row.IsNull(valueField) Then
                    Dim value = Convert.ToDouble(row(valueField), CultureInfo.InvariantCulture)
                    If Not Net48.IsFinite(value) Then Throw New InvalidOperationException($"Chart '{chart.Name}' series '{designerSeries.Name}' contains a non-finite measure.")
                    state.Values += 1
                    state.Sum += value
                    state.Minimum = Math.Min(state.Minimum, value)
                    state.Maximum = Math.Max(state.Maximum, value)
                End If
            Next
            Dim points As New List(Of SeriesPoint)()
            Dim orderedGroups = groups.AsEnumerable()
            ' Date argument columns are sorted chronologically; for other argument types no sort
            ' is applied.
            If rows.Columns(argumentField).DataType Is GetType(System.DateTime) Then
                designerSeries.ArgumentScaleType = ScaleType.DateTime
                orderedGroups = groups.OrderBy(Function(group) CDate(group.Key))
            End If
            For Each group In orderedGroups
                Dim state = group.Value
                Dim value As Double
                Select Case summaryFunction
                    Case "COUNT"
                        value = state.Rows
                    Case "SUM"
                        value = state.Sum
                    Case "AVERAGE", "AVG"
                        ' Groups whose measures are all null produce no point for AVERAGE, MIN or
                        ' MAX. SUM yields 0 for such groups because Sum starts at 0.
                        If state.Values = 0 Then Continue For
                        value = state.Sum / state.Values
                    Case "MIN"
                        If state.Values = 0 Then Continue For
                        value = state.Minimum
                    Case "MAX"
                        If state.Values = 0 Then Continue For
                        value = state.Maximum
                End Select
                If Not Net48.IsFinite(value) Then Throw New InvalidOperationException($"Chart '{chart.Name}' series '{designerSeries.Name}' produced a non-finite aggregate.")
                ' The scale type follows the key type of each point, so if key types were mixed,
                ' the last point would decide it.
                If TypeOf group.Key Is System.DateTime Then
                    designerSeries.ArgumentScaleType = ScaleType.DateTime
                    points.Add(New SeriesPoint(CDate(group.Key), value))
                ElseIf TypeOf group.Key Is String Then
                    designerSeries.ArgumentScaleType = ScaleType.Qualitative
                    points.Add(New SeriesPoint(CStr(group.Key), value))
                Else
                    designerSeries.ArgumentScaleType = ScaleType.Numerical
                    points.Add(New SeriesPoint(Convert.ToDouble(group.Key, CultureInfo.InvariantCulture), value))
                End If
            Next
            ' On an XY diagram, date and numeric arguments get a continuous X axis, so gaps
            ' between bins stay proportional.
            If spec.version >= 2 AndAlso TypeOf chart.Diagram Is XYDiagram Then
                Dim axis = CType(chart.Diagram, XYDiagram).AxisX
                If designerSeries.ArgumentScaleType = ScaleType.DateTime Then axis.DateTimeScaleOptions.ScaleMode = ScaleMode.Continuous
                If designerSeries.ArgumentScaleType = ScaleType.Numerical Then axis.NumericScaleOptions.ScaleMode = ScaleMode.Continuous
            End If
            ' Points are replaced, not appended, so repeated prints do not accumulate points.
            designerSeries.Points.Clear()
            designerSeries.Points.AddRange(points.ToArray())
        Next

        ' Counted once per Apply after all series are filled; a run that throws is not counted.
        renderStatuses.GetValue(chart, Function(key) New RenderStatus()).Count += 1
    End Sub

    ''' <summary>
    ''' Floors a date to the start of its bin of multiplier units. Sub-month units count tick
    ''' multiples from tick zero. Minute with multiplier 15 gives 9,000,000,000 ticks, so a time of
    ''' 10:37 falls back to 10:30. The Kind of the input date is kept.
    ''' </summary>
    Friend Shared Function BinDate(value As Date, unit As String, multiplier As Integer) As Date
        If multiplier <= 0 Then Throw New InvalidOperationException("Chart time grain multiplier must be positive.")
        ' Under Option Compare Text the unit names match in any letter case.
        Select Case unit
            Case "Millisecond" : Dim ticks = 10000L * multiplier : Return New Date(value.Ticks \ ticks * ticks, value.Kind)
            Case "Second" : Dim ticks = 10000000L * multiplier : Return New Date(value.Ticks \ ticks * ticks, value.Kind)
            Case "Minute" : Dim ticks = 600000000L * multiplier : Return New Date(value.Ticks \ ticks * ticks, value.Kind)
            Case "Hour" : Dim ticks = 36000000000L * multiplier : Return New Date(value.Ticks \ ticks * ticks, value.Kind)
            Case "Day" : Dim ticks = 864000000000L * multiplier : Return New Date(value.Ticks \ ticks * ticks, value.Kind)
            ' Months are numbered from year 1 month 1. With multiplier 3, month 11 of year Y gives
            ' index (Y-1)*12+10, which floors to (Y-1)*12+9, so the result is month 10 of year Y,
            ' day 1.
            Case "Month"
                Dim month = (value.Year - 1) * 12 + value.Month - 1
                month = month \ multiplier * multiplier
                Return New Date(month \ 12 + 1, month Mod 12 + 1, 1, 0, 0, 0, value.Kind)
            ' Years are binned from year 1. With multiplier 5, year 7 gives (6 \ 5) * 5 + 1 = 6.
            Case "Year" : Return New Date((value.Year - 1) \ multiplier * multiplier + 1, 1, 1, 0, 0, 0, value.Kind)
            Case Else : Throw New InvalidOperationException($"scripted_points time grain '{unit}' is unsupported. Use exact supplied arguments or a supported native series; do not change its meaning.")
        End Select
    End Function

    ''' <summary>
    ''' Strips a leading "member." from a field name. With member "Orders", "Orders.Amount" becomes
    ''' "Amount", while "Customers.Name" is returned unchanged.
    ''' </summary>
    Private Shared Function Unqualify(member As String, field As String) As String
        Return If(field.StartsWith(member & ".", StringComparison.Ordinal), field.Substring(member.Length + 1), field)
    End Function

    ''' <summary>
    ''' Fills parameter values inside a parsed filter in place. The visited set stops a node from
    ''' being processed twice when it is reachable by more than one path.
    ''' </summary>
    Private Shared Sub BindParameters(node As CriteriaOperator, chart As XRChart, visited As HashSet(Of CriteriaOperator))
        If node Is Nothing OrElse Not visited.Add(node) Then Return
        Dim operandParameter = TryCast(node, OperandParameter)
        If operandParameter IsNot Nothing Then
            ' Chart parameters take precedence over report parameters; the name match ignores
            ' case. A chart parameter without a bound Parameter uses the report's current column
            ' value.
            Dim designerParameter = chart.Parameters.Cast(Of XRControlParameter)().FirstOrDefault(Function(value) value.Name = operandParameter.ParameterName)
            If designerParameter IsNot Nothing Then
                operandParameter.Value = If(designerParameter.Parameter IsNot Nothing, designerParameter.Parameter.Value, chart.Report.GetCurrentColumnValue(Unqualify(chart.DataMember, designerParameter.DataMember)))
            Else
                Dim reportParameter = (CType(chart.Report, XtraReport)).Parameters.Cast(Of Parameter)().FirstOrDefault(Function(value) value.Name = operandParameter.ParameterName)
                ' A filter parameter that neither the chart nor the report supplies fails the
                ' render instead of filtering with an empty value.
                If reportParameter Is Nothing Then Throw New InvalidOperationException($"Chart parameter '{operandParameter.ParameterName}' is unavailable.")
                operandParameter.Value = reportParameter.Value
            End If
            Return
        End If
        ' Child operators are found by reflection over all public instance properties and fields,
        ' so every operator type, including collections of operands, is walked without
        ' type-specific code.
        For Each member In node.GetType().GetMembers(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
            Dim value As Object = Nothing
            If TypeOf member Is Reflection.PropertyInfo Then
                Dim [property] = DirectCast(member, Reflection.PropertyInfo)
                ' Indexers and write-only properties cannot be read without arguments, so they are
                ' skipped.
                If [property].GetIndexParameters().Length > 0 OrElse Not [property].CanRead Then Continue For
                value = [property].GetValue(node)
            ElseIf TypeOf member Is Reflection.FieldInfo Then
                value = DirectCast(member, Reflection.FieldInfo).GetValue(node)
            Else : Continue For : End If
            If TypeOf value Is CriteriaOperator Then
                BindParameters(DirectCast(value, CriteriaOperator), chart, visited)
            ElseIf TypeOf value Is System.Collections.IEnumerable AndAlso Not TypeOf value Is String Then
                For Each nested In DirectCast(value, System.Collections.IEnumerable)
                    BindParameters(TryCast(nested, CriteriaOperator), chart, visited)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' JSON payload shared by the script marker and the handler argument. Its property names are
    ''' the serialized JSON names, so renaming them would break specifications already stored in
    ''' reports.
    ''' </summary>
    Public Class Specification
        Public Property version As Integer = 1
        Public Property dataMember As String = ""
        Public Property priorHandler As String = ""
        Public Property series As New List(Of FinishedReportDesignerChartSeries)()
    End Class

    ''' <summary>
    ''' Running totals for one argument group. Minimum and Maximum start at the infinities, so the
    ''' first measure always replaces them.
    ''' </summary>
    Private Class AggregateState
        Public Rows As Long
        Public Values As Long
        Public Sum As Double
        Public Minimum As Double = Double.PositiveInfinity
        Public Maximum As Double = Double.NegativeInfinity
    End Class
End Class
