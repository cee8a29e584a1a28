' Builds and edits DevExpress dashboard items from declarative designer operations. The Create*
' functions resolve the operation's data source schema, name the new item uniquely and bind
' dimensions and measures resolved through that schema. They then pass the item to the shared
' ApplyVisualizeDesignerTopN, interactivity and pie presentation steps. The other helpers change
' existing items: reflection-based property mutation along a dotted path, and filter strings that
' are rewritten against the item's own data items and checked with the criteria parser before
' being stored.
Imports DevExpress.DashboardCommon
Imports DevExpress.Data.Filtering
Imports System.Reflection
Imports System.Text.RegularExpressions


Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Walks a dotted property path from the target and assigns the converted value to the last
    ''' segment. For "Outer.Inner" it reads Outer from the target, then sets Inner on that object.
    ''' Empty segments are dropped, so "Outer..Inner" behaves the same. The catalog check must run
    ''' first, because the GetProperty results below are used without their own null checks.
    ''' </summary>
    Private Shared Sub ApplyVisualizeDesignerProperty(target As Object, mutation As VisualizeDesignerPropertyMutation)
        If target Is Nothing OrElse mutation Is Nothing OrElse String.IsNullOrWhiteSpace(mutation.propertyPath) Then
            Throw New InvalidOperationException("Each declarative property mutation requires an exact propertyPath.")
        End If

        Dim reason As String = ""
        If Not VisualizeDesignerCapabilityCatalog.Default.IsGenericPropertyPathSupported(target.GetType(), mutation.propertyPath, reason) Then
            Throw New InvalidOperationException("Property path `" & mutation.propertyPath & "` is unavailable for safe declarative mutation: " & reason & ".")
        End If

        ' Intermediate objects are only read, never created, so a null link stops the mutation
        ' instead of building new objects.
        Dim current As Object = target
        Dim segments = mutation.propertyPath.Split("."c).Select(Function(segment) segment.Trim()).Where(Function(segment) segment.Length > 0).ToArray()
        ' The loop stops one short of the last segment, so current ends as the object that owns
        ' the property being set.
        For index = 0 To segments.Length - 2
            current = current.GetType().GetProperty(segments(index), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).GetValue(current)
            If current Is Nothing Then
                Throw New InvalidOperationException("Nested property `" & segments(index) & "` on `" & mutation.propertyPath & "` is null and cannot be constructed safely.")
            End If
        Next

        Dim [property] As PropertyInfo = current.GetType().GetProperty(segments.Last(), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
        ' A missing value is converted from an empty string rather than passed as Nothing, so the
        ' converter decides what empty means for the property type.
        Dim value As Object = VisualizeDesignerCapabilityCatalog.ConvertPropertyValue(If(mutation.value, ""), [property].PropertyType)
        [property].SetValue(current, value)
    End Sub

    ''' <summary>
    ''' Only data-bound items can carry a filter; a blank or whitespace filter clears the item's
    ''' filter instead of being validated.
    ''' </summary>
    Private Shared Sub ApplyVisualizeDesignerItemFilter(dashboardModel As Dashboard, operation As VisualizeDesignerOperation)
        Dim item As DataDashboardItem = TryCast(FindVisualizeDesignerDashboardItem(dashboardModel, operation.itemName), DataDashboardItem)
        If item Is Nothing Then
            Throw New InvalidOperationException("Data-bound dashboard item `" & operation.itemName & "` was not found.")
        End If

        If String.IsNullOrWhiteSpace((operation.filterString)) Then
            item.FilterString = ""
        Else
            item.FilterString = NormalizeVisualizeDesignerItemFilter(item, operation)
        End If
    End Sub

    ''' <summary>
    ''' Rewrites a user filter so its field references match the item's own data items, rejects
    ''' full-date comparisons on Year-grouped dates and checks the syntax before returning. An empty
    ''' or missing filter returns "" without any parsing.
    ''' </summary>
    Private Shared Function NormalizeVisualizeDesignerItemFilter(item As DataDashboardItem, operation As VisualizeDesignerOperation) As String
        If item Is Nothing Then Throw New InvalidOperationException("The filter target is not a data-bound dashboard item.")

        Dim filterString As String = If(operation?.filterString, "").Trim()
        If String.IsNullOrWhiteSpace(filterString) Then Return ""

        Dim fields = EnumerateVisualizeDesignerDataItems(item).ToList()
        Dim dateFields As New List(Of DataItem)()
        ' Lookup by data member or name is limited to the data items already bound to this item,
        ' so fields outside the item cannot be resolved here.
        Dim findByName As Func(Of String, DataItem) = Function(name) VisualizeDesignerDimensionReferenceParser.FindByDataMemberOrName(fields, name)

        ' First pass: GetYear([X]) or Year([X]), in any letter case and with any spacing, is
        ' replaced by the resolved reference alone. A filter like "Year([Date]) >= 2016" therefore
        ' compares the dimension itself with 2016.
        Dim normalizedFilter As String = Regex.Replace(filterString,
            "(?i)\b(?:GetYear|Year)\s*\(\s*\[([^\]]+)\]\s*\)",
            Function(found) VisualizeDesignerDimensionReferenceParser.ResolveAndQuoteReference(found.Groups(1).Value.Trim(), findByName))

        ' Second pass: every remaining bracketed name is resolved, with the brackets still
        ' included. This call is the only place dateFields gets entries, so it must run before the
        ' loop below.
        normalizedFilter = Regex.Replace(normalizedFilter,
            "\[([^\]]+)\]",
            Function(found) VisualizeDesignerDimensionReferenceParser.ResolveAndQuoteReference(found.Groups(0).Value, findByName, True, dateFields))

        ' Only Year-grouped date dimensions are checked. The patterns look for the dimension's
        ' UniqueId in brackets on either side of a comparison with a #...# date literal, so this
        ' relies on the second pass having written references in that form.
        For Each tnsDate As Dimension In dateFields.OfType(Of Dimension)()
            If tnsDate.DateTimeGroupInterval = DateTimeGroupInterval.Year Then
                Dim tnsUniqueId As String = Regex.Escape(tnsDate.UniqueId)
                Dim directDateComparison As Boolean = Regex.IsMatch(normalizedFilter, "(?i)\[" & tnsUniqueId & "\]\s*(?:=|<>|!=|>=|<=|>|<)\s*#") _
                    OrElse Regex.IsMatch(normalizedFilter, "(?i)#(?:[^#]+)#\s*(?:=|<>|!=|>=|<=|>|<)\s*\[" & tnsUniqueId & "\]")

                If directDateComparison Then
                    Throw New InvalidOperationException("`" & tnsDate.DataMember & "` is grouped by Year on this item. Compare it directly to year numbers, such as `[" & tnsDate.DataMember & "] >= 2016`, instead of using full date literals.")
                End If
            End If
        Next

        ' The parsed result is discarded; the call makes a malformed filter throw here instead of
        ' being stored on the item.
        CriteriaOperator.Parse(normalizedFilter)
        Return normalizedFilter
    End Function

    ''' <summary>
    ''' Applies the optional pie formatting options. Each option is applied only when it parses, so
    ''' a missing or unrecognised value leaves that pie setting unchanged, and a null pie or
    ''' operation does nothing.
    ''' </summary>
    Private Shared Sub ApplyVisualizeDesignerPiePresentation(pie As PieDashboardItem, operation As VisualizeDesignerOperation)
        If pie Is Nothing OrElse operation Is Nothing Then Return

        Dim labelContentType As PieValueType
        If [Enum].TryParse(NormalizeVisualizeDesignerPieValueType(operation.labelContentType), True, labelContentType) Then

            pie.LabelContentType = labelContentType
        End If
        Dim tooltipContentType As PieValueType
        If [Enum].TryParse(NormalizeVisualizeDesignerPieValueType(operation.tooltipContentType), True, tooltipContentType) Then

            pie.TooltipContentType = tooltipContentType
        End If
        Dim labelPosition As PointLabelPosition
        If [Enum].TryParse(If(operation.labelPosition, ""), True, labelPosition) Then

            pie.LabelPosition = labelPosition
        End If

        ' Precision is applied whether or not a format type parses, so a precision without a
        ' format type still reaches every value measure.
        Dim formatType As DataItemNumericFormatType
        If [Enum].TryParse(If(operation.numericFormatType, ""), True, formatType) Then
            For Each valueMeasure In pie.Values
                valueMeasure.NumericFormat.FormatType = formatType
                If operation.precision.HasValue Then valueMeasure.NumericFormat.Precision = operation.precision.Value
            Next
        ElseIf operation.precision.HasValue Then
            For Each valueMeasure In pie.Values
                valueMeasure.NumericFormat.Precision = operation.precision.Value
            Next
        End If

        ' Unit, precision, format type and group separator are set on every measure in pie.Values,
        ' so measures added after this call keep their own formats.
        Dim numericUnit As DataItemNumericUnit
        If [Enum].TryParse(If(operation.numericUnit, ""), True, numericUnit) Then
            For Each valueMeasure In pie.Values : valueMeasure.NumericFormat.Unit = numericUnit : Next
        End If
        If operation.includeGroupSeparator.HasValue Then
            For Each valueMeasure In pie.Values
                valueMeasure.NumericFormat.IncludeGroupSeparator = operation.includeGroupSeparator.Value
            Next
        End If
    End Sub

    ''' <summary>
    ''' The first dimension field becomes the chart argument and the rest become series dimensions,
    ''' so at least one dimension field is required before dimensions(0) is read.
    ''' </summary>
    Private Function CreateVisualizeDesignerChart(dashboardModel As Dashboard, operation As VisualizeDesignerOperation) As ChartDashboardItem
        Dim schema = ResolveVisualizeDesignerDataSourceSchema(dashboardModel, operation.dataSourceName)
        Dim chart As New ChartDashboardItem() With {.ComponentName = CreateUniqueDashboardComponentName(dashboardModel, operation.itemName, Nothing), .Name = ResolveDashboardItemTitle(operation)}
        chart.DataSource = schema.DataSource
        chart.ShowCaption = operation.showCaption
        Dim dimensions As List(Of String) = NormalizeFieldList(operation.dimensionFields)
        chart.Arguments.Add(New Dimension(ResolveSchemaField(schema, dimensions(0))))
        For Each seriesDimension As String In dimensions.Skip(1)
            chart.SeriesDimensions.Add(New Dimension(ResolveSchemaField(schema, seriesDimension)))
        Next

        ' All series go into one new pane, one series per measure field, and they share one series
        ' type and one summary type.
        Dim pane As New ChartPane()
        chart.Panes.Add(pane)
        Dim seriesType As SimpleSeriesType
        ' The parse result is ignored: a missing chart type means Bar, and an unrecognised one
        ' leaves seriesType at the enum's default value.
        [Enum].TryParse(If(operation.chartType, "Bar"), True, seriesType)
        Dim measureSummaryType As SummaryType = ParseSummaryType(operation.summaryType)
        For Each measureField As String In NormalizeFieldList(operation.measureFields)
            Dim newSeries As New SimpleSeries(seriesType) With {.Value = New Measure(ResolveSchemaField(schema, measureField), measureSummaryType)}
            pane.Series.Add(newSeries)
        Next

        ' Top N is applied to the first argument, ranked by the series' measures, so it must run
        ' after the arguments and series are added.
        ApplyVisualizeDesignerTopN(chart.Arguments.FirstOrDefault(), pane.Series.OfType(Of SimpleSeries)().[Select](Function(series) series.Value), operation, schema, measureSummaryType)
        ApplyVisualizeDesignerInteractivity(chart.InteractivityOptions, operation)
        Return chart
    End Function

    ''' <summary>
    ''' Dimension columns are added before measure columns, so the grid shows the columns in that
    ''' order; every measure column uses the same summary type.
    ''' </summary>
    Private Function CreateVisualizeDesignerGrid(dashboardModel As Dashboard, operation As VisualizeDesignerOperation) As GridDashboardItem
        Dim schema = ResolveVisualizeDesignerDataSourceSchema(dashboardModel, operation.dataSourceName)
        Dim grid As New GridDashboardItem() With {.ComponentName = CreateUniqueDashboardComponentName(dashboardModel, operation.itemName, Nothing), .Name = ResolveDashboardItemTitle(operation)}
        grid.DataSource = schema.DataSource
        grid.ShowCaption = operation.showCaption
        For Each dimensionField As String In NormalizeFieldList(operation.dimensionFields)
            grid.Columns.Add(New GridDimensionColumn(New Dimension(ResolveSchemaField(schema, dimensionField))))
        Next

        Dim measureSummaryType As SummaryType = ParseSummaryType(operation.summaryType)
        For Each measureField As String In NormalizeFieldList(operation.measureFields)
            grid.Columns.Add(New GridMeasureColumn(New Measure(ResolveSchemaField(schema, measureField), measureSummaryType)))
        Next

        ApplyVisualizeDesignerInteractivity(grid.InteractivityOptions, operation)
        Return grid
    End Function

    Private Function CreateVisualizeDesignerCard(dashboardModel As Dashboard, operation As VisualizeDesignerOperation) As CardDashboardItem
        Dim schema = ResolveVisualizeDesignerDataSourceSchema(dashboardModel, operation.dataSourceName)
        Dim cardItem As New CardDashboardItem() With {.ComponentName = CreateUniqueDashboardComponentName(dashboardModel, operation.itemName, Nothing), .Name = ResolveDashboardItemTitle(operation)}
        cardItem.DataSource = schema.DataSource
        cardItem.ShowCaption = operation.showCaption
        ' Explicit series dimension fields take priority; the general dimension list is used only
        ' when none are given.
        Dim seriesDimensions As List(Of String) = NormalizeFieldList(operation.seriesDimensionFields)
        If seriesDimensions.Count = 0 Then seriesDimensions = NormalizeFieldList(operation.dimensionFields)

        For Each seriesDimension As String In seriesDimensions
            cardItem.SeriesDimensions.Add(New Dimension(ResolveSchemaField(schema, seriesDimension)))
        Next

        Dim measureSummaryType As SummaryType = ParseSummaryType(operation.summaryType)
        Dim measures As List(Of String) = NormalizeFieldList(operation.measureFields)
        Dim targetMeasures As List(Of String) = NormalizeFieldList(operation.targetMeasureFields)
        ' Targets pair with actual measures by position. With measures [A, B] and targets [T],
        ' card A gets target T and card B has none; targets beyond the measure count are ignored.
        For index As Integer = 0 To measures.Count - 1
            Dim kpi As New Card() With {.ActualValue = New Measure(ResolveSchemaField(schema, measures(index)), measureSummaryType), .LayoutTemplate = New CardStretchedLayoutTemplate()}
            If index < targetMeasures.Count Then kpi.TargetValue = New Measure(ResolveSchemaField(schema, targetMeasures(index)), measureSummaryType)
            cardItem.Cards.Add(kpi)
        Next

        Return cardItem
    End Function

    Private Function CreateVisualizeDesignerGauge(dashboardModel As Dashboard, operation As VisualizeDesignerOperation) As GaugeDashboardItem
        Dim schema = ResolveVisualizeDesignerDataSourceSchema(dashboardModel, operation.dataSourceName)
        Dim gaugeItem As New GaugeDashboardItem() With {.ComponentName = CreateUniqueDashboardComponentName(dashboardModel, operation.itemName, Nothing), .Name = ResolveDashboardItemTitle(operation)}
        gaugeItem.DataSource = schema.DataSource
        gaugeItem.ShowCaption = operation.showCaption
        Dim viewType As GaugeViewType
        ' A missing view type means CircularFull. An unrecognised one leaves viewType at the
        ' enum's default value, because the parse result is not checked.
        [Enum].TryParse(If(operation.gaugeViewType, "CircularFull"), True, viewType)
        gaugeItem.ViewType = viewType
        Dim seriesDimensions As List(Of String) = NormalizeFieldList(operation.seriesDimensionFields)
        If seriesDimensions.Count = 0 Then seriesDimensions = NormalizeFieldList(operation.dimensionFields)

        For Each seriesDimension As String In seriesDimensions
            gaugeItem.SeriesDimensions.Add(New Dimension(ResolveSchemaField(schema, seriesDimension)))
        Next

        Dim measureSummaryType As SummaryType = ParseSummaryType(operation.summaryType)
        Dim measures As List(Of String) = NormalizeFieldList(operation.measureFields)
        Dim targetMeasures As List(Of String) = NormalizeFieldList(operation.targetMeasureFields)
        ' Targets pair with gauge measures by position, the same way as card targets.
        For index As Integer = 0 To measures.Count - 1
            Dim gaugeElement As New Gauge(New Measure(ResolveSchemaField(schema, measures(index)), measureSummaryType))
            If index < targetMeasures.Count Then gaugeElement.TargetValue = New Measure(ResolveSchemaField(schema, targetMeasures(index)), measureSummaryType)
            gaugeItem.Gauges.Add(gaugeElement)
        Next

        Return gaugeItem
    End Function

    ''' <summary>
    ''' Every dimension field becomes a treemap argument and every measure field a value, all with
    ''' the same summary type.
    ''' </summary>
    Private Function CreateVisualizeDesignerTreemap(dashboardModel As Dashboard, operation As VisualizeDesignerOperation) As TreemapDashboardItem
        Dim schema = ResolveVisualizeDesignerDataSourceSchema(dashboardModel, operation.dataSourceName)
        Dim treemap As New TreemapDashboardItem() With {.ComponentName = CreateUniqueDashboardComponentName(dashboardModel, operation.itemName, Nothing), .Name = ResolveDashboardItemTitle(operation)}
        treemap.DataSource = schema.DataSource
        treemap.ShowCaption = operation.showCaption
        For Each dimensionField As String In NormalizeFieldList(operation.dimensionFields)
            treemap.Arguments.Add(New Dimension(ResolveSchemaField(schema, dimensionField)))
        Next

        Dim measureSummaryType As SummaryType = ParseSummaryType(operation.summaryType)
        For Each measureField As String In NormalizeFieldList(operation.measureFields)
            treemap.Values.Add(New Measure(ResolveSchemaField(schema, measureField), measureSummaryType))
        Next

        ApplyVisualizeDesignerInteractivity(treemap.InteractivityOptions, operation)
        Return treemap
    End Function

    ''' <summary>
    ''' Like the chart: the first dimension is the pie argument and the rest are series dimensions,
    ''' so at least one dimension field is required. Presentation runs last so it formats the value
    ''' measures already added.
    ''' </summary>
    Private Function CreateVisualizeDesignerPie(dashboardModel As Dashboard, operation As VisualizeDesignerOperation) As PieDashboardItem
        Dim schema = ResolveVisualizeDesignerDataSourceSchema(dashboardModel, operation.dataSourceName)
        Dim pie As New PieDashboardItem() With {.ComponentName = CreateUniqueDashboardComponentName(dashboardModel, operation.itemName, Nothing), .Name = ResolveDashboardItemTitle(operation)}
        pie.DataSource = schema.DataSource
        pie.ShowCaption = operation.showCaption
        Dim dimensions As List(Of String) = NormalizeFieldList(operation.dimensionFields)
        pie.Arguments.Add(New Dimension(ResolveSchemaField(schema, dimensions(0))))
        For Each seriesDimension As String In dimensions.Skip(1)
            pie.SeriesDimensions.Add(New Dimension(ResolveSchemaField(schema, seriesDimension)))
        Next

        Dim measureSummaryType As SummaryType = ParseSummaryType(operation.summaryType)
        For Each measureField As String In NormalizeFieldList(operation.measureFields)
            pie.Values.Add(New Measure(ResolveSchemaField(schema, measureField), measureSummaryType))
        Next

        ApplyVisualizeDesignerTopN(pie.Arguments.FirstOrDefault(), pie.Values, operation, schema, measureSummaryType)
        ApplyVisualizeDesignerInteractivity(pie.InteractivityOptions, operation)
        ApplyVisualizeDesignerPiePresentation(pie, operation)
        Return pie
    End Function

    ''' <summary>
    ''' Turns on Top N for one dimension when topNCount is positive; a missing, zero or negative
    ''' count, or a missing dimension, leaves it untouched.
    ''' </summary>
    Private Shared Sub ApplyVisualizeDesignerTopN(topNDimension As Dimension, measures As IEnumerable(Of Measure), operation As VisualizeDesignerOperation, schema As VisualizeDesignerDataSourceSchema, measureSummaryType As SummaryType)
        If topNDimension Is Nothing OrElse operation Is Nothing OrElse Not operation.topNCount.HasValue OrElse operation.topNCount.Value <= 0 Then Return
        Dim measureField As String = If(operation.topNMeasureField, "").Trim()
        ' Without an explicit ranking field, the first measure field of the operation is used.
        If String.IsNullOrWhiteSpace(measureField) Then measureField = NormalizeFieldList(operation.measureFields).FirstOrDefault()
        Dim fieldName As String = ResolveSchemaField(schema, measureField)
        ' A measure already on the item with the same field name is reused. Only when none matches
        ' is a new measure created, and it is not among the item's values.
        Dim selectedMeasure As Measure = If(measures, Enumerable.Empty(Of Measure)()).FirstOrDefault(Function(candidate) SameVisualizeDesignerFieldName(candidate.DataMember, fieldName))
        If selectedMeasure Is Nothing Then selectedMeasure = New Measure(fieldName, measureSummaryType)
        Dim mode As DimensionTopNMode
        ' A missing or unrecognised mode falls back to Top.
        If Not [Enum].TryParse(If(operation.topNMode, "Top"), True, mode) Then mode = DimensionTopNMode.Top
        topNDimension.TopNOptions.Enabled = True
        topNDimension.TopNOptions.Count = operation.topNCount.Value
        topNDimension.TopNOptions.Mode = mode
        topNDimension.TopNOptions.Measure = selectedMeasure
        topNDimension.TopNOptions.ShowOthers = operation.showOthers
    End Sub

    ''' <summary>
    ''' Builds a checked combo box, so users can select several values, with one filter dimension
    ''' per dimension field. Unlike the other items, no interactivity options are applied here.
    ''' </summary>
    Private Function CreateVisualizeDesignerComboFilter(dashboardModel As Dashboard, operation As VisualizeDesignerOperation) As ComboBoxDashboardItem
        Dim schema = ResolveVisualizeDesignerDataSourceSchema(dashboardModel, operation.dataSourceName)
        Dim filter As New ComboBoxDashboardItem() With {.ComponentName = CreateUniqueDashboardComponentName(dashboardModel, operation.itemName, Nothing), .Name = ResolveDashboardItemTitle(operation)}
        filter.DataSource = schema.DataSource
        filter.ShowCaption = operation.showCaption
        filter.ComboBoxType = ComboBoxDashboardItemType.Checked
        For Each dimensionField As String In NormalizeFieldList(operation.dimensionFields)
            filter.FilterDimensions.Add(New Dimension(ResolveSchemaField(schema, dimensionField)))
        Next

        Return filter
    End Function
End Class
