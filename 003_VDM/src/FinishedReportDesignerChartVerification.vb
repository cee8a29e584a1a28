' Checks each chart a report prints against an independent recomputation from the rows the chart
' is assigned, and records the outcome in Evidence and Issues. The constructor attaches three
' handlers to every chart: BeforePrint clears that chart's record of drawn points,
' CustomDrawSeriesPoint records the drawn points of Top N series, and AfterPrint calls Observe.
' Observe groups and aggregates the source rows itself, compares the result with the series
' points, and passes verified Top N pie series to VerifyTopN. CompleteCoverage then records charts
' that never printed, and Dispose detaches the handlers. Option Compare Text makes the = string
' comparisons below, such as parameter names, case-insensitive.
Option Compare Text

Imports DevExpress.Data.Filtering
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraCharts
Imports System.ComponentModel
Imports Microsoft.VisualBasic.CompilerServices

''' <summary>
''' Construct before the report prints so every chart event is seen. Call CompleteCoverage after
''' printing, then Dispose.
''' </summary>
Friend NotInheritable Class FinishedReportDesignerChartVerification
    Implements IDisposable

    Private ReadOnly report As XtraReport
    Private ReadOnly arithmetic As FinishedReportDesignerArithmetic
    Private ReadOnly charts As List(Of XRChart)
    ''' <summary>
    ''' Charts whose AfterPrint has fired. CompleteCoverage uses it to find charts that produced no
    ''' evidence.
    ''' </summary>
    Private ReadOnly observed As New HashSet(Of XRChart)
    ''' <summary>
    ''' The handler delegates are kept in fields so Dispose can remove the same instances it
    ''' attached.
    ''' </summary>
    Private ReadOnly handler As EventHandler
    Private ReadOnly beforeHandler As BeforePrintEventHandler
    Private ReadOnly drawHandler As CustomDrawSeriesPointEventHandler
    ''' <summary>
    ''' Per chart, then per series, maps each drawn point to its argument text and first value.
    ''' BeforePrint replaces a chart's entry, so only that chart's latest print is kept.
    ''' </summary>
    Private ReadOnly drawn As New Dictionary(Of XRChart, Dictionary(Of Series, Dictionary(Of SeriesPoint, KeyValuePair(Of String, Double))))
    ''' <summary>
    ''' Each entry is an anonymous record for one series or one Top N check. Series that throw
    ''' appear here with a message but add nothing to Issues.
    ''' </summary>
    Friend ReadOnly Evidence As New List(Of Object)
    Friend ReadOnly Issues As New List(Of String)

    ''' <summary>
    ''' Static description of what the checks cover; its conditions match the exceptions thrown by
    ''' Observe and VerifyTopN.
    ''' </summary>
    Friend Shared Function DescribeCoverage() As Object
        Return New With {
            .verifiable = New With {
                .aggregations = New String() {"SUM", "AVERAGE", "MIN", "MAX", "COUNT()"},
                .evidence = "Accessible single-value series or COUNT() series, assigned direct-table rows, supported filters and explicit argument grain. Source points are checked before native display grouping.",
                .not_claimed = "Related-table scopes, inaccessible native points, axis-driven time aggregation and unsupported expressions require separate evidence. Native chart support does not imply independent arithmetic coverage."
            },
            .rendered_top_n = New With {
                .check = "rendered_top_n",
                .chart_types = New String() {"pie", "doughnut"},
                .evidence = "Qualitative single-value series with independently verified source points, finite positive values, count-based cutoff and an unambiguous remainder label. Actual drawn points must be observed.",
                .not_claimed = "Bar and other views, threshold-based cutoffs, empty/nonpositive values and ambiguous remainder labels are not covered by the rendered Top N checker. Source-point evidence alone does not verify drawn Top N or the remainder value."
            },
            .authoring_guidance = "Choose from live native capabilities and this verification coverage together. Preserve explicit requested semantics; when an optional display choice cannot be independently checked, consider an equivalent verifiable design. An unavailable check is not a demonstrated report defect."
        }
    End Function

    Friend Sub New(ByVal owner As XtraReport, ByVal evaluator As FinishedReportDesignerArithmetic)
        report = owner
        arithmetic = evaluator
        ' Only charts found at construction receive handlers, and only they are reported by
        ' CompleteCoverage.
        charts = FinishedReportDesignerNativeBuilder.AllControls(report).OfType(Of XRChart)().ToList()
        handler = New EventHandler(Sub(ByVal sender As Object, ByVal args As EventArgs)
                                       Observe(DirectCast(sender, XRChart))
                                   End Sub)
        beforeHandler = New BeforePrintEventHandler(
            Sub(sender As Object, args As CancelEventArgs)
                Dim chart = DirectCast(sender, XRChart)
                ' A fresh map on each print stops points from an earlier print of the same chart
                ' mixing into the Top N check.
                drawn(chart) = New Dictionary(Of Series, Dictionary(Of SeriesPoint, KeyValuePair(Of String, Double)))()
            End Sub)
        drawHandler = New CustomDrawSeriesPointEventHandler(
            Sub(sender As Object, args As CustomDrawSeriesPointEventArgs)
                Dim chart = DirectCast(sender, XRChart)
                Dim series = args.Series
                ' Only Top N series with one value per point are recorded, because VerifyTopN
                ' compares a single value per label.
                If series IsNot Nothing AndAlso series.TopNOptions.Enabled AndAlso args.SeriesPoint.Values.Length = 1 Then
                    Dim byPoint As Dictionary(Of Series, Dictionary(Of SeriesPoint, KeyValuePair(Of String, Double))) = Nothing
                    ' Points from a chart whose BeforePrint has not run are dropped, which
                    ' VerifyTopN later reports as nothing observed.
                    If drawn.TryGetValue(chart, byPoint) Then
                        If Not byPoint.ContainsKey(series) Then byPoint(series) = New Dictionary(Of SeriesPoint, KeyValuePair(Of String, Double))()
                        byPoint(series)(args.SeriesPoint) = New KeyValuePair(Of String, Double)(args.SeriesPoint.Argument, args.SeriesPoint.Values(0))
                    End If
                End If
            End Sub)
        For Each chart As XRChart In charts
            AddHandler chart.BeforePrint, beforeHandler
            AddHandler chart.CustomDrawSeriesPoint, drawHandler
            AddHandler chart.AfterPrint, handler
        Next chart
    End Sub

    Private Sub Observe(ByVal chart As XRChart)
        observed.Add(chart)
        Dim logicalRenderSpecification = FinishedReportDesignerChartPoints.ReadSpecification(chart)
        For seriesIndex = 0 To chart.Series.Count - 1
            Dim series = chart.Series(seriesIndex)
            ' Each series has its own Try, so one unsupported series is recorded as unverified and
            ' the loop moves on to the next.
            Try
                Dim member = FinishedReportDesignerNativeBuilder.DataMemberFor(chart, report)
                Dim table = FinishedReportDesignerNativeBuilder.ResolveBoundTable(If(series.DataSource, FinishedReportDesignerNativeBuilder.DataSourceFor(chart, report)), member)
                ' A data member containing a dot points to a related table, whose row scope this
                ' check does not rebuild.
                If table Is Nothing OrElse member.Contains("."c) Then Throw New InvalidOperationException("Related or unavailable chart row scope requires separate review.")
                ' A saved specification supplies series definitions by position. Otherwise they
                ' are read from the native series properties.
                Dim logicalSeries = If(logicalRenderSpecification IsNot Nothing, logicalRenderSpecification.series(seriesIndex),
                                       New FinishedReportDesignerChartSeries() With {.argumentField = series.ArgumentDataMember, .valueFields = series.ValueDataMembers.Cast(Of String)().ToList(),
                                       .summaryFunction = series.QualitativeSummaryOptions.SummaryFunction, .filterExpression = series.FilterString})
                ' This holds the position of the opening parenthesis: "SUM([Amount])" gives 3 and
                ' the aggregation "SUM". A value below 1 means there is no parenthesis or no name
                ' before it.
                Dim summaryFunction = logicalSeries.summaryFunction.IndexOf("("c)
                If summaryFunction < 1 Then Throw New InvalidOperationException("The chart has no declared supported aggregation.")
                Dim aggregation = logicalSeries.summaryFunction.Substring(0, summaryFunction).Trim().ToUpperInvariant()
                If Not New String() {"SUM", "AVERAGE", "MIN", "MAX", "COUNT"}.Contains(aggregation) Then Throw New InvalidOperationException("The chart aggregate needs separate verification.")
                ' "COUNT( )" becomes "()" once spaces are removed and is accepted; "COUNT([Id])"
                ' is rejected.
                If aggregation = "COUNT" AndAlso logicalSeries.summaryFunction.Substring(summaryFunction).Replace(" ", "") <> "()" Then Throw New InvalidOperationException("Only explicit COUNT() row counting is independently supported.")
                ' AndAlso binds tighter than OrElse, so this requires exactly one value field, or
                ' none for COUNT, plus a non-empty argument field.
                If logicalSeries.valueFields.Count <> 1 AndAlso (aggregation <> "COUNT" OrElse logicalSeries.valueFields.Count <> 0) OrElse
                        String.IsNullOrEmpty(logicalSeries.argumentField) Then Throw New InvalidOperationException("Only declared single-value series or COUNT() series can be independently checked.")
                ' Field names may be prefixed with the data member; stripping it lets them match
                ' the table's columns.
                Dim argumentField = Unqualify(member, logicalSeries.argumentField)
                Dim valueField = If(logicalSeries.valueFields.Count = 0, "", Unqualify(member, logicalSeries.valueFields.Single()))
                If String.IsNullOrEmpty(valueField) AndAlso aggregation <> "COUNT" Then Throw New InvalidOperationException("This aggregate requires an assigned value field.")
                Dim filter = ParseFilter(chart, logicalSeries.filterExpression)
                ' The argument column, the value column when present, and every property the
                ' filter references are requested so the filter and grouping can read them.
                Dim required As IEnumerable(Of String) = If(String.IsNullOrEmpty(valueField), New String() {argumentField}, New String() {argumentField, valueField})
                If filter IsNot Nothing Then required = required.Concat(FinishedReportDesignerValidator.ReferencedProperties(filter, New HashSet(Of CriteriaOperator)(), False))
                Dim readableTable = arithmetic.EvaluationRows(report, table, member, required)
                ' Without a saved logical-point contract, native object access can
                ' diverge across DevExpress point/data shapes; require a semantically
                ' equivalent scripted contract rather than accepting this truncated
                ' verification path.
                If logicalRenderSpecification Is Nothing AndAlso series.Points.Count = 0 Then Throw New InvalidOperationException("Native chart points are inaccessible; use a semantically equivalent scripted_points contract for independent checking or provide separate review.")
                ' On the native path with a DateTime argument, the series' explicit measure unit
                ' is copied in so source rows are binned the same way. Axis-driven units are
                ' rejected.
                If logicalRenderSpecification Is Nothing AndAlso readableTable.Columns(argumentField).DataType Is GetType(DateTime) Then
                    If series.DateTimeSummaryOptions.UseAxisMeasureUnit Then
                        Throw New InvalidOperationException("Native axis time aggregation requires separate review; observable Series.Points may precede display aggregation. Use scripted_points for independent verification of an explicit grain.")
                    End If
                    logicalSeries.dateTimeMeasureUnit = series.DateTimeSummaryOptions.MeasureUnit.ToString()
                    logicalSeries.dateTimeMeasureUnitMultiplier = series.DateTimeSummaryOptions.MeasureUnitMultiplier
                End If
                ' Deleted rows are excluded, matching rows a chart would not bind.
                Dim rows = readableTable.DefaultView.Cast(Of DataRowView)().
                    Where(Function(row) row.Row.RowState <> DataRowState.Deleted).ToList()
                If filter IsNot Nothing AndAlso rows.Count > 0 Then
                    ' Property descriptors come from the first row; all rows come from the same
                    ' view, so they share them.
                    Dim evaluator = New DevExpress.Data.Filtering.Helpers.ExpressionEvaluator(System.ComponentModel.TypeDescriptor.GetProperties(rows(0)), filter)
                    rows = rows.Where(Function(row) Convert.ToBoolean(evaluator.Evaluate(row), Globalization.CultureInfo.InvariantCulture)).ToList()
                End If
                Dim expected = New Dictionary(Of String, Double)(StringComparer.Ordinal)
                ' Rows with a null argument are skipped. A DateTime argument is binned only when a
                ' unit is set and the contract is native or version 2 or later; other values group
                ' as they are.
                For Each group In rows.Where(Function(row) Not row.Row.IsNull(argumentField)).GroupBy(Function(row) As Object
                                                                                                          Dim value = row(argumentField)
                                                                                                          If TypeOf value Is DateTime AndAlso
                                                                                                                  Not String.IsNullOrEmpty(logicalSeries.dateTimeMeasureUnit) Then
                                                                                                              If logicalRenderSpecification Is Nothing OrElse logicalRenderSpecification.version >= 2 Then
                                                                                                                  Return FinishedReportDesignerChartVerification.IndependentTimeBin(CDate(value), logicalSeries.dateTimeMeasureUnit, logicalSeries.dateTimeMeasureUnitMultiplier)
                                                                                                              End If
                                                                                                          End If
                                                                                                          Return value
                                                                                                      End Function)
                    ' COUNT counts every row in the group. Other aggregates use only non-null
                    ' values, converted with the invariant culture.
                    Dim values = If(aggregation <> "COUNT",
                                    group.Where(Function(row) Not row.Row.IsNull(valueField)).[Select](Function(row) Convert.ToDouble(row(valueField), Globalization.CultureInfo.InvariantCulture)).ToArray(),
                                    Array.Empty(Of Double)())
                    If values.Any(Function(candidateValue) Not Net48.IsFinite(candidateValue)) Then Throw New InvalidOperationException("Non-finite chart values require separate review.")
                    ' When a group has no non-null values, SUM still yields a point with value 0.
                    ' AVERAGE, MIN and MAX skip the group, since those functions throw on an empty
                    ' sequence.
                    If aggregation = "COUNT" OrElse aggregation = "SUM" OrElse values.Length <> 0 Then
                        Dim value As Double
                        Select Case aggregation
                            Case "COUNT" : value = group.Count()
                            Case "SUM" : value = values.Sum()
                            Case "AVERAGE" : value = values.Average()
                            Case "MIN" : value = values.Min()
                            Case "MAX" : value = values.Max()
                        End Select
                        ' If two group keys produce the same text, for example integer 1 and
                        ' double 1.0, Add throws and the series is recorded as unverified.
                        expected.Add(Key(group.Key), value)
                    End If
                Next
                Dim actual = New Dictionary(Of String, Double)(StringComparer.Ordinal)
                ' Native points use the same Key text, taken from the typed argument for DateTime
                ' and numerical scales. Values.Single throws on multi-value points, and a repeated
                ' argument makes Add throw.
                For Each point As SeriesPoint In series.Points
                    Dim argument As Object = point.Argument
                    If series.ActualArgumentScaleType = ScaleType.DateTime Then argument = point.DateTimeArgument
                    If series.ActualArgumentScaleType = ScaleType.Numerical Then argument = point.NumericalArgument
                    actual.Add(Key(argument), point.Values.Single())
                Next
                ' Equal counts plus every expected key present means both key sets are equal. The
                ' tolerance is the larger of 1e-6 and a relative 1e-12, so an expected value of
                ' 1e10 allows a difference of 0.01.
                Dim matches = expected.Count = actual.Count AndAlso expected.All(Function(pair) actual.ContainsKey(pair.Key) AndAlso Math.Abs(actual(pair.Key) - pair.Value) <= Math.Max(0.000001, Math.Abs(pair.Value) * 0.000000000001))
                Evidence.Add(New With {.chart = chart.Name, .series = series.Name, .matches = matches, .expected_points = expected.Count,
                    .actual_points = actual.Count, .source_rows = rows.Count, .native_top_n = series.TopNOptions.Enabled,
                    .evidence = "All source point arguments and aggregate values compared to independent assigned-row grouping and filtering, before any native Top N display grouping."})
                If Not matches Then Issues.Add("Chart '" & chart.Name & "' series '" & series.Name & "' does not match its independent assigned-row aggregation (" & expected.Count & " expected and " & actual.Count & " actual points).")
                ' The Top N check receives the source result, and is treated as qualitative only
                ' when the argument column holds strings.
                If series.TopNOptions.Enabled Then VerifyTopN(chart, series, expected, matches, readableTable.Columns(argumentField).DataType Is GetType(String))
            Catch ex As Exception
                Evidence.Add(New With {.chart = chart.Name, .series = series.Name, .verified = False, .message = ex.Message})
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Checks the points actually drawn for a Top N series, captured by the CustomDrawSeriesPoint
    ''' handler, against the verified source aggregation.
    ''' </summary>
    Private Sub VerifyTopN(ByVal chart As XRChart, ByVal series As Series,
                           ByVal expected As Dictionary(Of String, Double), ByVal sourceVerified As Boolean,
                           ByVal qualitative As Boolean)
        Try
            If Not sourceVerified Then Throw New InvalidOperationException("Source points must pass independent aggregation before native Top N can be verified.")
            ' Rejects the series when its argument column is not text, when its scale type is
            ' neither Qualitative nor Auto, or when its view is not a pie or doughnut.
            If Not qualitative OrElse
                    (series.ArgumentScaleType <> ScaleType.Qualitative AndAlso series.ArgumentScaleType <> ScaleType.Auto OrElse
                     Not TypeOf series.View Is PieSeriesViewBase) Then
                Throw New InvalidOperationException("Rendered Top N verification currently covers qualitative pie and doughnut series only.")
            End If
            ' Positive values keep the ranking and the remainder sum meaningful for pie slices.
            If expected.Count = 0 OrElse expected.Values.Any(Function(value) value <= 0 OrElse Not Net48.IsFinite(value)) Then
                Throw New InvalidOperationException("Empty, zero or negative pie values require separate rendered Top N review.")
            End If
            Dim options = series.TopNOptions
            Dim byPoint As Dictionary(Of Series, Dictionary(Of SeriesPoint, KeyValuePair(Of String, Double))) = Nothing
            Dim actualByPoint As Dictionary(Of SeriesPoint, KeyValuePair(Of String, Double)) = Nothing
            If Not drawn.TryGetValue(chart, byPoint) OrElse
                    Not byPoint.TryGetValue(series, actualByPoint) OrElse actualByPoint.Count = 0 Then
                Throw New InvalidOperationException("No rendered native Top N points were observed.")
            End If
            Dim actualPoints = actualByPoint.Values.ToList()
            ' DevExpress uses this label when no explicit remainder label is
            ' supplied.  Derive it from the rendered shape and reject
            ' ambiguous cases rather than substituting a local default.
            Dim othersArgument = options.OthersArgument
            ' With no explicit remainder label, a single drawn label that is not a source category
            ' is taken as the label. For example, source A, B and C with count 2 drawn as A, B and
            ' "Others" gives "Others".
            If String.IsNullOrEmpty(othersArgument) Then
                Dim unknownLabels = actualPoints.Where(Function(point) Not expected.ContainsKey(point.Key)).
                    [Select](Function(point) point.Key).Distinct(StringComparer.Ordinal).ToArray()
                If unknownLabels.Length > 1 Then Throw New InvalidOperationException("The native default remainder label could not be identified uniquely.")
                If unknownLabels.Length = 1 Then
                    othersArgument = unknownLabels(0)
                ElseIf options.ShowOthers AndAlso options.Mode = TopNMode.Count AndAlso options.Count < expected.Count Then
                    Throw New InvalidOperationException("The default remainder label cannot be distinguished from a source category.")
                End If
            End If
            If expected.ContainsKey(othersArgument) Then Throw New InvalidOperationException("A source argument matches the native Others label; separate grouped-point identification is required.")
            ' Drawn points whose labels are source categories. Each must appear once and carry its
            ' source value.
            Dim shown = actualPoints.Where(Function(point) expected.ContainsKey(point.Key)).ToList()
            Dim shownLabels = shown.[Select](Function(point) point.Key).ToHashSet(StringComparer.Ordinal)
            Dim verified = shownLabels.Count = shown.Count AndAlso shown.All(Function(point) SameValue(point.Value, expected(point.Key)))
            Select Case options.Mode
                Case TopNMode.Count
                    ' The cutoff is capped at the number of categories. A configured count of 0 or
                    ' less fails here.
                    Dim count = Math.Min(options.Count, expected.Count)
                    If count < 1 Then Throw New InvalidOperationException("Native Top N count must be positive.")
                    ' The count-th largest value is the cutoff. For values 50, 30, 30 and 10 with
                    ' count 2 the threshold is 30, so 50 must be shown along with either 30, which
                    ' allows ties.
                    Dim threshold = expected.Values.OrderByDescending(Function(value) value).ElementAt(count - 1)
                    verified = verified AndAlso shownLabels.Count = count AndAlso shownLabels.All(Function(label) expected(label) >= threshold) AndAlso expected.Where(Function(pair) pair.Value > threshold).All(Function(pair) shownLabels.Contains(pair.Key))
                Case Else
                    Throw New InvalidOperationException("Threshold-based Top N requires separate rendered grouping review.")
            End Select
            ' Categories that are not drawn make up the remainder. Showing A(50) and B(30) from
            ' the example leaves 30 + 10 = 40.
            Dim omittedPoints = expected.Where(Function(pair) Not shownLabels.Contains(pair.Key)).ToArray()
            Dim omittedTotal = omittedPoints.Sum(Function(pair) pair.Value)
            ' This comparison is ordinal, like the dictionaries used for the other label lookups,
            ' so Option Compare Text does not apply.
            Dim othersPoints = actualPoints.Where(Function(point) String.Equals(point.Key, othersArgument, StringComparison.Ordinal)).ToList()
            ' Exactly one Others point is expected when ShowOthers is on and something was
            ' omitted. The total drawn count must equal the shown labels plus that point, and its
            ' value must equal the omitted total.
            Dim expectsOthers = options.ShowOthers AndAlso omittedPoints.Length > 0
            verified = verified AndAlso othersPoints.Count = (If(expectsOthers, 1, 0)) AndAlso
                actualPoints.Count = shownLabels.Count + (If(expectsOthers, 1, 0)) AndAlso
                (Not expectsOthers OrElse SameValue(othersPoints(0).Value, omittedTotal))
            Evidence.Add(New With {.chart = chart.Name, .series = series.Name, .check = "rendered_top_n", .matches = verified,
                .mode = options.Mode.ToString(), .count = options.Count, .show_others = options.ShowOthers,
                .others_argument = othersArgument, .source_points = expected.Count, .shown_points = shownLabels.Count,
                .actual_points = actualPoints.Count, .omitted_source_total = omittedTotal,
                .drawn_others_value = If(othersPoints.Count = 1, CType(othersPoints(0).Value, Double?), Nothing),
                .evidence = "Actual drawn pie/doughnut arguments and values checked against independent source aggregation, cutoff ranking and the sum of all omitted categories. Equal-valued cutoff ties are allowed. Hidden Others values are not claimed as drawn evidence."})
            If Not verified Then Issues.Add("Chart '" & chart.Name & "' series '" & series.Name & "' rendered Top N points or its Others value differ from independent source aggregation.")
        Catch ex As Exception
            Evidence.Add(New With {.chart = chart.Name, .series = series.Name, .check = "rendered_top_n",
                .matches = False, .message = ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same tolerance as the source comparison in Observe, but also requires the drawn
    ''' value to be finite.
    ''' </summary>
    Private Shared Function SameValue(ByVal actual As Double, ByVal expected As Double) As Boolean
        Return Net48.IsFinite(actual) AndAlso Math.Abs(actual - expected) <= Math.Max(0.000001, Math.Abs(expected) * 0.000000000001)
    End Function

    ''' <summary>
    ''' Floors a date to a multiple of the given unit, counted from 1 January of year 1. It throws
    ''' for units it does not handle, such as weeks or quarters.
    ''' </summary>
    Private Shared Function IndependentTimeBin(ByVal value As Date, ByVal unit As String, ByVal multiplier As Integer) As Date
        If multiplier <= 0 Then Throw New InvalidOperationException("Independent chart grain must be positive.")
        If unit = "Month" Then
            ' Months are counted from January of year 1. For 2024-05-17 with multiplier 3: 24280 -
            ' 1 = 24279 months, which gives 1 April 2024.
            Dim month = (value.Year - 1) * 12 + value.Month - 1
            Return New Date(1, 1, 1).AddMonths(month - (month Mod multiplier))
        End If
        ' For 2024 with multiplier 5: 2024 - (2023 Mod 5) = 2021.
        If unit = "Year" Then Return New Date(value.Year - ((value.Year - 1) Mod multiplier), 1, 1)
        If unit = "Millisecond" OrElse unit = "Second" OrElse unit = "Minute" OrElse unit = "Hour" OrElse unit = "Day" Then
            Dim ticksPerUnit = New Dictionary(Of String, Long) From {{"Millisecond", 10000}, {"Second", 10000000},
                {"Minute", 600000000}, {"Hour", 36000000000}, {"Day", 864000000000}}
            ' Fixed-length units floor the tick count to a multiple of unit ticks times the
            ' multiplier, keeping the original DateTimeKind.
            Dim ticks = ticksPerUnit(unit) * multiplier
            Return New Date(value.Ticks - (value.Ticks Mod ticks), value.Kind)
        End If
        Throw New InvalidOperationException("This time grain requires separate independent verification.")
    End Function

    ''' <summary>
    ''' Returns Nothing for a blank expression, which means no filtering. Each parameter operand is
    ''' bound by name to a chart parameter first and then to a report parameter; a name matching
    ''' neither throws.
    ''' </summary>
    Private Function ParseFilter(ByVal chart As XRChart, ByVal expression As String) As CriteriaOperator
        If String.IsNullOrWhiteSpace(expression) Then Return Nothing
        Dim operands() As OperandValue = Nothing
        Dim criteria = CriteriaOperator.Parse(expression, operands)
        For Each parameter As OperandParameter In If(operands, Array.Empty(Of OperandValue)()).OfType(Of OperandParameter)()
            Dim binding = chart.Parameters.Cast(Of XRControlParameter)().FirstOrDefault(
                Function(item) item.Name = parameter.ParameterName)
            If binding Is Nothing Then
                Dim reportParameter = report.Parameters.Cast(Of DevExpress.XtraReports.Parameters.Parameter)().
                    FirstOrDefault(Function(candidate) candidate.Name = parameter.ParameterName)
                If reportParameter Is Nothing Then Throw New InvalidOperationException("A chart filter parameter is unavailable.")
                parameter.Value = reportParameter.Value
                Continue For
            End If
            ' A chart parameter takes its bound parameter's value or, failing that, the report's
            ' current value of its data member column.
            parameter.Value = If(binding.Parameter IsNot Nothing, binding.Parameter.Value,
                                 chart.Report.GetCurrentColumnValue(Unqualify(chart.DataMember, binding.DataMember)))
        Next parameter
        Return criteria
    End Function

    ''' <summary>
    ''' With member "Orders", "Orders.Amount" becomes "Amount". Any other field is returned
    ''' unchanged, compared ordinally.
    ''' </summary>
    Private Shared Function Unqualify(ByVal member As String, ByVal field As String) As String
        Return If(field.StartsWith(member & ".", StringComparison.Ordinal), field.Substring(member.Length + 1), field)
    End Function

    ''' <summary>
    ''' Gives source and drawn arguments one text form: DateTime in round-trip "O" format, strings
    ''' unchanged, and everything else through Decimal "G29", so 1 and 1.0 both become "1". Values
    ''' Decimal cannot hold make the conversion throw.
    ''' </summary>
    Private Shared Function Key(ByVal value As Object) As String
        If TypeOf value Is DateTime Then Return CDate(value).ToString("O", Globalization.CultureInfo.InvariantCulture)
        If TypeOf value Is String Then Return CStr(value)
        Return Convert.ToDecimal(value, Globalization.CultureInfo.InvariantCulture).ToString("G29", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Call after printing, so charts that were never printed are reported as unverified.
    ''' </summary>
    Friend Sub CompleteCoverage()
        For Each chart In charts.Where(Function(item) Not observed.Contains(item))
            Evidence.Add(New With {.chart = chart.Name, .verified = False,
                                  .message = "The chart did not print in this data/filter scope; no points were independently observed."})
        Next chart
    End Sub

    ''' <summary>
    ''' Removes the exact delegate instances attached in the constructor from every chart collected
    ''' at construction.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each chart In charts
            RemoveHandler chart.BeforePrint, beforeHandler
            RemoveHandler chart.CustomDrawSeriesPoint, drawHandler
            RemoveHandler chart.AfterPrint, handler
        Next chart
    End Sub
End Class
