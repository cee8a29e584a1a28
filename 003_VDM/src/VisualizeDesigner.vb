' Turns one designer operation into data-role bindings on a native dashboard item that already
' exists in the dashboard, inside a ribbon form class. The item is found by name, optionally
' renamed, required to be a data item and pointed at the data source resolved for the operation;
' the field lists and summary type are then normalized once. A chain of type checks follows, and
' the first matching branch rebuilds that item type's roles, enforces its minimum fields, runs any
' shared top-N, interactivity or presentation steps and returns. Two small factories build every
' Dimension and Measure through the same schema field resolution.
Imports System
Imports System.Drawing
Imports System.Linq
Imports System.Text.Json
Imports System.Xml.Linq
Imports DevExpress.AIIntegration.DataAnalysis
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardCommon.Maps
Imports DevExpress.Utils
Imports DevExpress.UtilsUI
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.XtraLayout
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraReports.Extensions
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraGauges.Core.Model
Imports DevExpress.XtraGauges.Win
Imports DevExpress.XtraGauges.Win.Gauges.Linear
Imports DevExpress.BarCodes
Imports DevExpress.XtraCharts
Imports DevExpress.XtraCharts.Native
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Encoding
Imports Newtonsoft.Json.Linq
Imports VDMBase
Imports VDMQuery
Imports System.Web

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IVisualizeDesignerPreviewHost, IVisualizeDesignerRequestPublicationHost, IVisualizeDesignerProgressHost, IVisualizeDesignerBridgitHost, IVisualizeDesignerCancellableHost

    ''' <summary>
    ''' Rebinds one dashboard item in place. Each branch clears the roles it owns before refilling
    ''' them, so repeated calls replace bindings rather than add to them. Branches are tried in the
    ''' order written, and the first matching type wins and returns. Where a branch validates varies
    ''' from type to type, so some items are left cleared or partly filled when the operation is
    ''' rejected.
    ''' </summary>
    Private Sub ApplyNativeVisualizeDesignerDataBindings(ByVal dashboard As DevExpress.DashboardCommon.Dashboard, ByVal operation As VisualizeDesignerOperation)
        ' The lookup uses operation.itemName; a missing item stops the operation before anything
        ' is changed.
        Dim item = FindVisualizeDesignerDashboardItem(dashboard, operation.itemName)
        If item Is Nothing Then Throw New InvalidOperationException($"Native dashboard item `{operation.itemName}` was not found.")

        ' The rename runs before the data-role check below, so a title given for an item that
        ' cannot take data is still applied when that check throws. Whitespace-only titles are
        ' ignored and the existing name is kept.
        If Not String.IsNullOrWhiteSpace(operation.title) Then item.Name = operation.title.Trim()

        Dim dataItem = TryCast(item, DevExpress.DashboardCommon.DataDashboardItem)
        If dataItem Is Nothing Then Throw New InvalidOperationException($"Native dashboard object `{operation.itemName}` ({item.GetType().Name}) does not expose data roles.")

        ' The data source is assigned before any role is rebuilt, so a later validation failure
        ' still leaves the item pointed at the new source.
        Dim schema = ResolveVisualizeDesignerDataSourceSchema(dashboard, operation.dataSourceName)
        dataItem.DataSource = schema.DataSource

        ' Each role list is normalized once here and shared by all branches; below they are only
        ' counted, indexed and enumerated, so the code relies on none of them being Nothing.
        Dim dimensionFields = NormalizeFieldList(operation.dimensionFields)
        Dim measureFields = NormalizeFieldList(operation.measureFields)
        Dim rowDimensionFields = NormalizeFieldList(operation.rowDimensionFields)
        Dim columnDimensionFields = NormalizeFieldList(operation.columnDimensionFields)
        Dim seriesDimensionFields = NormalizeFieldList(operation.seriesDimensionFields)
        Dim tooltipDimensionFields = NormalizeFieldList(operation.tooltipDimensionFields)
        Dim tooltipMeasureFields = NormalizeFieldList(operation.tooltipMeasureFields)
        Dim targetMeasureFields = NormalizeFieldList(operation.targetMeasureFields)
        ' One summary type applies to every measure this operation creates, including card and
        ' gauge targets, tooltip measures and map weights.
        Dim summaryType = ParseSummaryType(operation.summaryType)

        Dim pivot = TryCast(item, DevExpress.DashboardCommon.PivotDashboardItem)
        If pivot IsNot Nothing Then
            pivot.Rows.Clear()
            pivot.Columns.Clear()
            pivot.Values.Clear()

            ' Explicit row dimensions take priority; without them every general dimension becomes
            ' a row. Example: dimensionFields {Region, Product} with no row fields give rows
            ' Region then Product, and no columns unless columnDimensionFields has entries.
            Dim rowFields = If(rowDimensionFields.Count > 0, rowDimensionFields, dimensionFields)
            For Each visualizeDesignerRowField In rowFields
                pivot.Rows.Add(CreateVisualizeDesignerDimension(schema, visualizeDesignerRowField))
            Next

            For Each visualizeDesignerColumnField In columnDimensionFields
                pivot.Columns.Add(CreateVisualizeDesignerDimension(schema, visualizeDesignerColumnField))
            Next

            For Each visualizeDesignerMeasureField In measureFields
                pivot.Values.Add(CreateVisualizeDesignerMeasure(schema, visualizeDesignerMeasureField, summaryType))
            Next

            ' Checked after the collections were cleared and refilled, so a rejected pivot stays
            ' cleared or partly rebuilt.
            If pivot.Rows.Count = 0 OrElse pivot.Values.Count = 0 Then
                Throw New InvalidOperationException("A native pivot needs at least one row dimension and one value measure.")
            End If
            Return
        End If

        Dim scatterChart = TryCast(item, DevExpress.DashboardCommon.ScatterChartDashboardItem)
        If scatterChart IsNot Nothing Then
            scatterChart.Arguments.Clear()
            For Each visualizeDesignerArgumentField In dimensionFields
                scatterChart.Arguments.Add(CreateVisualizeDesignerDimension(schema, visualizeDesignerArgumentField))
            Next

            ' Each scatter role is resolved from its explicit operation field together with
            ' measureFields and its own position: 0 for X, 1 for Y and 2 for weight. X and Y are
            ' required. The weight is optional and is set to Nothing when it resolves empty.
            Dim xMeasure = ResolveVisualizeDesignerRoleField(operation.xMeasureField, measureFields, 0)
            Dim yMeasure = ResolveVisualizeDesignerRoleField(operation.yMeasureField, measureFields, 1)
            Dim weightMeasure = ResolveVisualizeDesignerRoleField(operation.weightMeasureField, measureFields, 2)

            If String.IsNullOrWhiteSpace(xMeasure) OrElse String.IsNullOrWhiteSpace(yMeasure) Then
                Throw New InvalidOperationException("A native scatter chart needs X and Y measure fields.")
            End If

            scatterChart.AxisXMeasure = CreateVisualizeDesignerMeasure(schema, xMeasure, summaryType)
            scatterChart.AxisYMeasure = CreateVisualizeDesignerMeasure(schema, yMeasure, summaryType)
            scatterChart.Weight = If(String.IsNullOrWhiteSpace(weightMeasure), Nothing, CreateVisualizeDesignerMeasure(schema, weightMeasure, summaryType))
            ApplyVisualizeDesignerInteractivity(scatterChart.InteractivityOptions, operation)
            Return
        End If

        Dim chart = TryCast(item, DevExpress.DashboardCommon.ChartDashboardItem)
        If chart IsNot Nothing Then
            chart.Arguments.Clear()
            chart.SeriesDimensions.Clear()
            chart.Panes.Clear()

            ' Unlike the pivot, the chart checks its minimum before adding anything, but
            ' Arguments, SeriesDimensions and Panes are already cleared by then.
            If dimensionFields.Count = 0 OrElse measureFields.Count = 0 Then
                Throw New InvalidOperationException("A native chart needs at least one argument dimension and one value measure.")
            End If

            ' Only the first dimension becomes the argument. Example: dimensions {Date, Region,
            ' Product} with no series fields give argument Date and series dimensions Region and
            ' Product. With seriesDimensionFields {Channel}, the argument is still Date, the only
            ' series dimension is Channel, and Region and Product go unused.
            chart.Arguments.Add(CreateVisualizeDesignerDimension(schema, dimensionFields(0)))
            Dim seriesFields = If(seriesDimensionFields.Count > 0, seriesDimensionFields, dimensionFields.Skip(1).ToList())
            For Each visualizeDesignerSeriesField In seriesFields
                chart.SeriesDimensions.Add(CreateVisualizeDesignerDimension(schema, visualizeDesignerSeriesField))
            Next

            ' All measures go into this one new pane, one series each, and all series share a
            ' single series type.
            Dim pane As New DevExpress.DashboardCommon.ChartPane()
            chart.Panes.Add(pane)
            Dim seriesType As DevExpress.DashboardCommon.SimpleSeriesType
            ' A null chartType falls back to "Bar". The parse ignores case, and text that names no
            ' SimpleSeriesType member also ends at Bar.
            If Not [Enum].TryParse(If(operation.chartType, "Bar"), True, seriesType) Then
                seriesType = DevExpress.DashboardCommon.SimpleSeriesType.Bar
            End If

            For Each visualizeDesignerChartMeasure In measureFields
                pane.Series.Add(New DevExpress.DashboardCommon.SimpleSeries(seriesType) With {.Value = CreateVisualizeDesignerMeasure(schema, visualizeDesignerChartMeasure, summaryType)})
            Next

            ' Top-N receives the argument dimension just added and the value measure of every
            ' series in the pane, so it must run after both are filled.
            ApplyVisualizeDesignerTopN(chart.Arguments.FirstOrDefault(), pane.Series.OfType(Of DevExpress.DashboardCommon.SimpleSeries)().[Select](Function(series) series.Value), operation, schema, summaryType)
            ApplyVisualizeDesignerInteractivity(chart.InteractivityOptions, operation)
            Return
        End If

        Dim grid = TryCast(item, DevExpress.DashboardCommon.GridDashboardItem)
        If grid IsNot Nothing Then
            grid.Columns.Clear()
            ' Dimension columns are added before measure columns, so the grid shows every
            ' dimension in list order, then every measure.
            For Each visualizeDesignerGridField In dimensionFields
                grid.Columns.Add(New DevExpress.DashboardCommon.GridDimensionColumn(CreateVisualizeDesignerDimension(schema, visualizeDesignerGridField)))
            Next

            For Each visualizeDesignerGridMeasure In measureFields
                grid.Columns.Add(New DevExpress.DashboardCommon.GridMeasureColumn(CreateVisualizeDesignerMeasure(schema, visualizeDesignerGridMeasure, summaryType)))
            Next

            If grid.Columns.Count = 0 Then
                Throw New InvalidOperationException("A native grid needs at least one field.")
            End If
            ApplyVisualizeDesignerInteractivity(grid.InteractivityOptions, operation)
            Return
        End If

        Dim card = TryCast(item, DevExpress.DashboardCommon.CardDashboardItem)
        If card IsNot Nothing Then
            card.Cards.Clear()
            card.SeriesDimensions.Clear()
            ' When any series dimension fields are given, they replace the general dimensions as
            ' card categories.
            For Each categoryField In If(seriesDimensionFields.Count > 0, seriesDimensionFields, dimensionFields)
                card.SeriesDimensions.Add(CreateVisualizeDesignerDimension(schema, categoryField))
            Next

            ' Targets pair with actual values by position. Example: measures {Sales, Profit} and
            ' targets {SalesPlan} give a Sales card with target SalesPlan and a Profit card with
            ' none; targets beyond the measure count are ignored. Every card gets a stretched
            ' layout template.
            For cardIndex = 0 To measureFields.Count - 1
                Dim kpi = New DevExpress.DashboardCommon.Card(CreateVisualizeDesignerMeasure(schema, measureFields(cardIndex), summaryType)) With {
                    .LayoutTemplate = New DevExpress.DashboardCommon.CardStretchedLayoutTemplate()
                }
                If cardIndex < targetMeasureFields.Count Then
                    kpi.TargetValue = CreateVisualizeDesignerMeasure(schema, targetMeasureFields(cardIndex), summaryType)
                End If
                card.Cards.Add(kpi)
            Next

            If card.Cards.Count = 0 Then
                Throw New InvalidOperationException("A native card item needs at least one actual-value measure.")
            End If
            Return
        End If

        Dim gauge = TryCast(item, DevExpress.DashboardCommon.GaugeDashboardItem)
        If gauge IsNot Nothing Then
            gauge.Gauges.Clear()
            gauge.SeriesDimensions.Clear()
            For Each categoryField In If(seriesDimensionFields.Count > 0, seriesDimensionFields, dimensionFields)
                gauge.SeriesDimensions.Add(CreateVisualizeDesignerDimension(schema, categoryField))
            Next

            ' Uses the same positional pairing of actual and target measures as the cards, but
            ' sets no layout template.
            For fieldIndex = 0 To measureFields.Count - 1
                Dim itemGauge = New DevExpress.DashboardCommon.Gauge(CreateVisualizeDesignerMeasure(schema, measureFields(fieldIndex), summaryType))
                If fieldIndex < targetMeasureFields.Count Then
                    itemGauge.TargetValue = CreateVisualizeDesignerMeasure(schema, targetMeasureFields(fieldIndex), summaryType)
                End If
                gauge.Gauges.Add(itemGauge)
            Next

            If gauge.Gauges.Count = 0 Then
                Throw New InvalidOperationException("A native gauge item needs at least one actual-value measure.")
            End If
            Return
        End If

        Dim pie = TryCast(item, DevExpress.DashboardCommon.PieDashboardItem)
        If pie IsNot Nothing Then
            pie.Arguments.Clear()
            pie.SeriesDimensions.Clear()
            pie.Values.Clear()

            ' The pie splits dimensions the same way as the chart: the first dimension is the
            ' argument, and the rest are series dimensions unless seriesDimensionFields is given.
            If dimensionFields.Count = 0 OrElse measureFields.Count = 0 Then
                Throw New InvalidOperationException("A native pie needs at least one argument dimension and one value measure.")
            End If

            pie.Arguments.Add(CreateVisualizeDesignerDimension(schema, dimensionFields(0)))
            For Each visualizeDesignerPieDimension In If(seriesDimensionFields.Count > 0, seriesDimensionFields, dimensionFields.Skip(1).ToList())
                pie.SeriesDimensions.Add(CreateVisualizeDesignerDimension(schema, visualizeDesignerPieDimension))
            Next
            For Each visualizeDesignerPieMeasure In measureFields
                pie.Values.Add(CreateVisualizeDesignerMeasure(schema, visualizeDesignerPieMeasure, summaryType))
            Next
            ' Top-N sees the argument and every value measure just added. Presentation settings
            ' are applied last, after the roles and interactivity are in place.
            ApplyVisualizeDesignerTopN(pie.Arguments.FirstOrDefault(), pie.Values, operation, schema, summaryType)
            ApplyVisualizeDesignerInteractivity(pie.InteractivityOptions, operation)
            ApplyVisualizeDesignerPiePresentation(pie, operation)
            Return
        End If

        Dim treemap = TryCast(item, DevExpress.DashboardCommon.TreemapDashboardItem)
        If treemap IsNot Nothing Then
            treemap.Arguments.Clear()
            treemap.Values.Clear()
            ' Every dimension becomes an argument, in list order, so the order of dimensionFields
            ' sets the order of the treemap's arguments.
            For Each visualizeDesignerTreemapDimension In dimensionFields
                treemap.Arguments.Add(CreateVisualizeDesignerDimension(schema, visualizeDesignerTreemapDimension))
            Next

            For Each visualizeDesignerTreemapMeasure In measureFields
                treemap.Values.Add(CreateVisualizeDesignerMeasure(schema, visualizeDesignerTreemapMeasure, summaryType))
            Next

            ' Validated after clearing and adding, as with the pivot.
            If treemap.Arguments.Count = 0 OrElse treemap.Values.Count = 0 Then
                Throw New InvalidOperationException("A native treemap needs at least one argument dimension and one value measure.")
            End If
            ApplyVisualizeDesignerInteractivity(treemap.InteractivityOptions, operation)
            Return
        End If

        Dim choropleth = TryCast(item, DevExpress.DashboardCommon.ChoroplethMapDashboardItem)
        If choropleth IsNot Nothing Then
            choropleth.Maps.Clear()
            choropleth.TooltipMeasures.Clear()
            ' The attribute comes from attributeField or dimension position 0. Further dimensions
            ' and the tooltip dimensions are not used by this branch.
            Dim attribute = ResolveVisualizeDesignerRoleField(operation.attributeField, dimensionFields, 0)
            If String.IsNullOrWhiteSpace(attribute) OrElse measureFields.Count = 0 Then
                Throw New InvalidOperationException("A native choropleth map needs an attribute dimension and at least one value measure.")
            End If

            choropleth.AttributeDimension = CreateVisualizeDesignerDimension(schema, attribute)
            For Each visualizeDesignerChoroplethMeasure In measureFields
                ' Each measure becomes its own value map.
                choropleth.Maps.Add(New DevExpress.DashboardCommon.ValueMap(CreateVisualizeDesignerMeasure(schema, visualizeDesignerChoroplethMeasure, summaryType)))
            Next
            For Each visualizeDesignerChoroplethTooltip In tooltipMeasureFields
                choropleth.TooltipMeasures.Add(CreateVisualizeDesignerMeasure(schema, visualizeDesignerChoroplethTooltip, summaryType))
            Next
            ApplyVisualizeDesignerInteractivity(choropleth.InteractivityOptions, operation)
            Return
        End If

        Dim geoPointMap = TryCast(item, DevExpress.DashboardCommon.GeoPointMapDashboardItem)
        If geoPointMap IsNot Nothing Then
            ' Coordinates are applied first, from the operation and the general dimensions. The
            ' value measure is optional: FirstOrDefault yields Nothing on an empty list, which
            ' leaves Value as Nothing.
            ApplyNativeVisualizeDesignerGeoCoordinates(geoPointMap, schema, operation, dimensionFields)
            Dim mapValue = measureFields.FirstOrDefault()
            geoPointMap.Value = If(String.IsNullOrWhiteSpace(mapValue), Nothing, CreateVisualizeDesignerMeasure(schema, mapValue, summaryType))
            ApplyNativeVisualizeDesignerMapTooltips(geoPointMap, schema, tooltipDimensionFields, tooltipMeasureFields, summaryType)
            ApplyVisualizeDesignerInteractivity(geoPointMap.InteractivityOptions, operation)
            Return
        End If

        Dim bubbleMap = TryCast(item, DevExpress.DashboardCommon.BubbleMapDashboardItem)
        If bubbleMap IsNot Nothing Then
            ApplyNativeVisualizeDesignerGeoCoordinates(bubbleMap, schema, operation, dimensionFields)
            ' Weight takes measure position 0 and color takes position 1, unlike the scatter
            ' branch, where weight is position 2. Weight is required and color is optional.
            Dim weightMeasure = ResolveVisualizeDesignerRoleField(operation.weightMeasureField, measureFields, 0)
            Dim colorMeasure = ResolveVisualizeDesignerRoleField(operation.colorMeasureField, measureFields, 1)
            If String.IsNullOrWhiteSpace(weightMeasure) Then Throw New InvalidOperationException("A native bubble map needs a weight measure.")
            bubbleMap.Weight = CreateVisualizeDesignerMeasure(schema, weightMeasure, summaryType)
            bubbleMap.Color = If(String.IsNullOrWhiteSpace(colorMeasure), Nothing, CreateVisualizeDesignerMeasure(schema, colorMeasure, summaryType))
            ApplyNativeVisualizeDesignerMapTooltips(bubbleMap, schema, tooltipDimensionFields, tooltipMeasureFields, summaryType)
            ApplyVisualizeDesignerInteractivity(bubbleMap.InteractivityOptions, operation)
            Return
        End If

        Dim pieMap = TryCast(item, DevExpress.DashboardCommon.PieMapDashboardItem)
        If pieMap IsNot Nothing Then
            ' Values are cleared only after the coordinate step. The check for at least one value
            ' comes last, after the tooltips are applied.
            ApplyNativeVisualizeDesignerGeoCoordinates(pieMap, schema, operation, dimensionFields)
            pieMap.Values.Clear()
            For Each visualizeDesignerPieMapMeasure In measureFields
                pieMap.Values.Add(CreateVisualizeDesignerMeasure(schema, visualizeDesignerPieMapMeasure, summaryType))
            Next

            ' Only the first series dimension is used as the pie argument. The coalesce to an
            ' empty string turns an empty list into a Nothing argument.
            Dim pieMapArgument = If(seriesDimensionFields.FirstOrDefault(), "")
            pieMap.Argument = If(String.IsNullOrWhiteSpace(pieMapArgument), Nothing, CreateVisualizeDesignerDimension(schema, pieMapArgument))
            ApplyNativeVisualizeDesignerMapTooltips(pieMap, schema, tooltipDimensionFields, tooltipMeasureFields, summaryType)

            If pieMap.Values.Count = 0 Then Throw New InvalidOperationException("A native pie map needs at least one value measure.")
            ApplyVisualizeDesignerInteractivity(pieMap.InteractivityOptions, operation)
            Return
        End If

        Dim rangeFilter = TryCast(item, DevExpress.DashboardCommon.RangeFilterDashboardItem)
        If rangeFilter IsNot Nothing Then
            rangeFilter.Series.Clear()
            rangeFilter.SeriesDimensions.Clear()
            ' The check runs after Series and SeriesDimensions are cleared. Series dimensions come
            ' only from seriesDimensionFields, without the fallback to the remaining general
            ' dimensions that the chart and pie use.
            If dimensionFields.Count = 0 OrElse measureFields.Count = 0 Then Throw New InvalidOperationException("A native range filter needs one argument dimension and at least one value measure.")
            rangeFilter.Argument = CreateVisualizeDesignerDimension(schema, dimensionFields(0))
            For Each visualizeDesignerRangeSeries In seriesDimensionFields
                rangeFilter.SeriesDimensions.Add(CreateVisualizeDesignerDimension(schema, visualizeDesignerRangeSeries))
            Next
            Dim rangeSeriesType As DevExpress.DashboardCommon.SimpleSeriesType
            ' Uses the same parse as the chart branch but defaults to Line. This branch applies
            ' neither interactivity nor top-N.
            If Not [Enum].TryParse(If(operation.chartType, "Line"), True, rangeSeriesType) Then rangeSeriesType = DevExpress.DashboardCommon.SimpleSeriesType.Line
            For Each visualizeDesignerRangeMeasure In measureFields
                rangeFilter.Series.Add(New DevExpress.DashboardCommon.SimpleSeries(rangeSeriesType) With {.Value = CreateVisualizeDesignerMeasure(schema, visualizeDesignerRangeMeasure, summaryType)})
            Next
            Return
        End If

        Dim boundImage = TryCast(item, DevExpress.DashboardCommon.BoundImageDashboardItem)
        If boundImage IsNot Nothing Then
            ' The image and alt text take dimension positions 0 and 1; only the image is required.
            Dim imageField = ResolveVisualizeDesignerRoleField(operation.imageField, dimensionFields, 0)
            Dim altTextField = ResolveVisualizeDesignerRoleField(operation.imageAltTextField, dimensionFields, 1)
            If String.IsNullOrWhiteSpace(imageField) Then
                Throw New InvalidOperationException("A native bound image needs an image dimension field.")
            End If
            boundImage.ImageDimension = CreateVisualizeDesignerDimension(schema, imageField)
            boundImage.ImageAltTextDimension = If(String.IsNullOrWhiteSpace(altTextField), Nothing, CreateVisualizeDesignerDimension(schema, altTextField))
            Return
        End If

        Dim comboBox = TryCast(item, DevExpress.DashboardCommon.ComboBoxDashboardItem)
        If comboBox IsNot Nothing Then
            ' The three filter item types pass all general dimensions to one shared helper, and
            ' measures and series fields are ignored for them.
            ApplyNativeVisualizeDesignerFilterDimensions(comboBox.FilterDimensions, schema, dimensionFields)
            Return
        End If

        Dim listBox = TryCast(item, DevExpress.DashboardCommon.ListBoxDashboardItem)
        If listBox IsNot Nothing Then
            ApplyNativeVisualizeDesignerFilterDimensions(listBox.FilterDimensions, schema, dimensionFields)
            Return
        End If

        Dim treeView = TryCast(item, DevExpress.DashboardCommon.TreeViewDashboardItem)
        If treeView IsNot Nothing Then
            ApplyNativeVisualizeDesignerFilterDimensions(treeView.FilterDimensions, schema, dimensionFields)
            Return
        End If

        Dim dateFilter = TryCast(item, DevExpress.DashboardCommon.DateFilterDashboardItem)
        If dateFilter IsNot Nothing Then
            ' Only the first dimension is bound; any further dimensions are ignored.
            If dimensionFields.Count = 0 Then Throw New InvalidOperationException("A native date filter needs a date dimension field.")
            dateFilter.Dimension = CreateVisualizeDesignerDimension(schema, dimensionFields(0))
            Return
        End If

        ' Reached by data items whose type matches no branch above. By this point the item's data
        ' source, and possibly its name, have already been changed.
        Throw New InvalidOperationException($"Native data-role binding is not available for {item.GetType().Name}.")
    End Sub

    ''' <summary>
    ''' Every dimension goes through ResolveSchemaField, so all roles map a requested field name in
    ''' the same way.
    ''' </summary>
    Private Shared Function CreateVisualizeDesignerDimension(ByVal schema As VisualizeDesignerDataSourceSchema, ByVal field As String) As DevExpress.DashboardCommon.Dimension
        Return New DevExpress.DashboardCommon.Dimension(ResolveSchemaField(schema, field))
    End Function

    ''' <summary>
    ''' Measures use the same field resolution, with the operation-wide summary type supplied by the
    ''' caller.
    ''' </summary>
    Private Shared Function CreateVisualizeDesignerMeasure(ByVal schema As VisualizeDesignerDataSourceSchema, ByVal field As String, ByVal summaryType As DevExpress.DashboardCommon.SummaryType) As DevExpress.DashboardCommon.Measure
        Return New DevExpress.DashboardCommon.Measure(ResolveSchemaField(schema, field), summaryType)
    End Function


End Class
