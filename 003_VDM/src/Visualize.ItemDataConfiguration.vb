' Applies individual designer operations to a DevExpress dashboard: grid captions and column
' order, card layout templates, chart series and axis titles, data-item formatting and Top N
' options, and generic property mutations. Each Apply method finds its target item by name, checks
' every input, and throws InvalidOperationException with a message listing the accepted values
' instead of guessing. Data items are resolved through FindVisualizeDesignerDataItem, which reads
' the item's repository by reflection and tries an exact UniqueId before a field name. Option
' Compare Text makes plain "=" and Select Case string comparisons in this file case-insensitive.
Option Compare Text

Imports System.Reflection
Imports DevExpress
Imports DevExpress.DashboardCommon

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IVisualizeDesignerPreviewHost, IVisualizeDesignerRequestPublicationHost, IVisualizeDesignerProgressHost, IVisualizeDesignerBridgitHost, IVisualizeDesignerCancellableHost


#Region "Dashboard V2 Visualize Designer Actions"

    ''' <summary>
    ''' Builds a case-insensitive map from each column's data-item UniqueId to the column. Captions
    ''' are applied first and the optional reorder second, so caption changes already made stay in
    ''' place if the reorder check then throws.
    ''' </summary>
    Private Shared Sub ApplyVisualizeDesignerGridColumns(dashboard As DashboardCommon.Dashboard, operation As VisualizeDesignerOperation)
        Dim gridItem = TryCast(FindVisualizeDesignerDashboardItem(dashboard, operation.itemName), DashboardCommon.GridDashboardItem)
        If gridItem Is Nothing Then Throw New InvalidOperationException($"Grid dashboard item `{operation.itemName}` was not found.")
        Dim columns = gridItem.Columns.Cast(Of DashboardCommon.GridColumnBase)().ToList()
        Dim columnsByExactId As New Dictionary(Of String, DashboardCommon.GridColumnBase)(StringComparer.OrdinalIgnoreCase)
        For Each column In columns
            Dim dataItem = GetVisualizeDesignerGridColumnDataItem(column)
            ' Every column must expose an ID before anything is changed, so each column can be
            ' addressed by a caption setting or by the reorder list.
            If dataItem Is Nothing OrElse String.IsNullOrWhiteSpace(dataItem.UniqueId) Then Throw New InvalidOperationException($"Grid column `{column.Name}` does not expose one safe configuration data-item ID.")
            ' Two columns whose IDs differ only by case share one key here. The later column wins
            ' the key, and no reorder request can then pass the permutation check, because the map
            ' holds fewer keys than there are columns.
            columnsByExactId(dataItem.UniqueId) = column
        Next
        For Each columnSetting In If(operation.gridColumns, New List(Of VisualizeDesignerGridColumnSetting)())
            If columnSetting Is Nothing OrElse String.IsNullOrWhiteSpace(columnSetting.dataItemId) Then Throw New InvalidOperationException("Each grid caption requires an exact dataItemId.")
            ' Brackets and spaces are removed before the lookup, so " [Sales] " finds the column
            ' keyed "Sales".
            Dim key = NormalizeVisualizeDesignerDataItemId(columnSetting.dataItemId)
            Dim column As DashboardCommon.GridColumnBase = Nothing
            If Not columnsByExactId.TryGetValue(key, column) Then
                Throw New InvalidOperationException($"Grid column data item `{columnSetting.dataItemId}` was not found. Exact IDs: {String.Join(", ", columnsByExactId.Keys.OrderBy(Function(value) value))}.")
            End If
            ' A null caption becomes an empty name. Whitespace around a caption is dropped.
            column.Name = If(columnSetting.caption, "").Trim()
        Next
        ' An empty or missing order list leaves the column order unchanged.
        Dim requestedOrder = (If(operation.columnOrderDataItemIds, New List(Of String)())).Select(AddressOf NormalizeVisualizeDesignerDataItemId).ToList()
        If requestedOrder.Count > 0 Then
            ' With columns A, B, C, the request [b, A, C] passes because matching ignores case.
            ' [A, A, C] fails the distinct count, [A, B] fails the length check, and [A, B, D]
            ' fails because D is not a key.
            If requestedOrder.Count <> columns.Count OrElse requestedOrder.Distinct(StringComparer.OrdinalIgnoreCase).Count <> columns.Count OrElse requestedOrder.Any(Function(value) Not columnsByExactId.ContainsKey(value)) Then
                Throw New InvalidOperationException($"Grid reorder must be a complete permutation of the existing column data-item IDs: {String.Join(", ", columns.Select(Function(column) GetVisualizeDesignerGridColumnDataItem(column).UniqueId))}.")
            End If
            ' The collection is cleared and refilled with the same column objects taken from the
            ' map, so captions set above are kept.
            gridItem.Columns.Clear()
            For Each columnId In requestedOrder
                gridItem.Columns.Add(columnsByExactId(columnId))
            Next
        End If
    End Sub


    ''' <summary>
    ''' "lightweight" is accepted as an alias for Compact, and the other names are matched without
    ''' regard to case. The template name is only checked inside the loop, so a card item with no
    ''' cards accepts any value, even a blank one, without error.
    ''' </summary>
    Private Shared Sub ApplyVisualizeDesignerCardLayoutTemplate(dashboard As DashboardCommon.Dashboard, operation As VisualizeDesignerOperation)
        Dim cardItem = TryCast(FindVisualizeDesignerDashboardItem(dashboard, operation.itemName), DashboardCommon.CardDashboardItem)
        If cardItem Is Nothing Then Throw New InvalidOperationException($"Card dashboard item `{operation.itemName}` was not found.")
        Dim templateName = (If(operation.cardLayoutTemplate, "")).Trim()
        If String.Equals(templateName, "lightweight", StringComparison.OrdinalIgnoreCase) Then
            templateName = "Compact"
        End If

        For Each card In cardItem.Cards
            ' Each card gets its own new template instance rather than one shared object.
            Select Case templateName.ToLowerInvariant()
                Case "stretched"
                    card.LayoutTemplate = New DashboardCommon.CardStretchedLayoutTemplate()
                Case "compact"
                    card.LayoutTemplate = New DashboardCommon.CardCompactLayoutTemplate()
                Case "centered"
                    card.LayoutTemplate = New DashboardCommon.CardCenteredLayoutTemplate()
                Case Else
                    Throw New InvalidOperationException($"Unsupported card layout template `{operation.cardLayoutTemplate}`. Use Stretched, Compact, or Centered.")
            End Select
        Next
    End Sub

    ''' <summary>
    ''' A pane name, when given, takes precedence over the index and must match exactly one pane,
    ''' ignoring case. Without a name the index defaults to 0. A chart with no panes always fails
    ''' here, and its message reports the range as 0--1.
    ''' </summary>
    Private Shared Function ResolveVisualizeDesignerChartPane(chart As DashboardCommon.ChartDashboardItem, operation As VisualizeDesignerOperation) As DashboardCommon.ChartPane
        If chart Is Nothing Then Return Nothing
        If Not String.IsNullOrWhiteSpace(operation.paneName) Then
            Dim exactPanes = chart.Panes.Cast(Of DashboardCommon.ChartPane)().Where(Function(pane) String.Equals(pane.Name, operation.paneName, StringComparison.OrdinalIgnoreCase)).ToList()
            If exactPanes.Count <> 1 Then Throw New InvalidOperationException($"Chart pane `{operation.paneName}` was not found uniquely.")
            Return exactPanes(0)
        End If
        Dim paneIndex = If(operation.paneIndex, 0)
        If paneIndex < 0 OrElse paneIndex >= chart.Panes.Count Then Throw New InvalidOperationException($"Chart pane index `{paneIndex}` is outside the existing pane range 0-{chart.Panes.Count - 1}.")
        Return chart.Panes(paneIndex)
    End Function

    ''' <summary>
    ''' The measure field is resolved against the schema of the chart's bound data source. The
    ''' series type defaults to Bar and is parsed ignoring case. The pane is resolved only after the
    ''' series is built, so a bad pane throws before anything is added to the chart.
    ''' </summary>
    Private Sub ApplyVisualizeDesignerChartSeries(dashboard As DashboardCommon.Dashboard, operation As VisualizeDesignerOperation)
        Dim chart = TryCast(FindVisualizeDesignerDashboardItem(dashboard, operation.itemName), DashboardCommon.ChartDashboardItem)
        If chart Is Nothing Then Throw New InvalidOperationException($"Chart dashboard item `{operation.itemName}` was not found.")
        If chart.DataSource Is Nothing Then Throw New InvalidOperationException($"Chart `{operation.itemName}` has no bound data source.")
        Dim measureField = ResolveSchemaField(ResolveVisualizeDesignerDataSourceSchema(dashboard, chart.DataSource.Name), operation.seriesMeasureField)
        Dim summaryType = ParseSummaryType(operation.seriesSummaryType)
        Dim seriesType As SimpleSeriesType
        If Not [Enum].TryParse(If(operation.seriesType, "Bar"), True, seriesType) Then Throw New InvalidOperationException($"Unsupported chart series type `{operation.seriesType}`.")
        Dim series = New SimpleSeries(seriesType) With {
            .Value = New Measure(measureField, summaryType),
            .Name = (If(operation.seriesName, "")).Trim(),
            .PlotOnSecondaryAxis = operation.plotOnSecondaryAxis
        }
        ResolveVisualizeDesignerChartPane(chart, operation).Series.Add(series)
    End Sub

    ''' <summary>
    ''' Only non-blank titles are written, so this method cannot clear an existing title. Title
    ''' visibility changes only when a value is supplied.
    ''' </summary>
    Private Shared Sub ApplyVisualizeDesignerChartAxes(dashboard As DashboardCommon.Dashboard, operation As VisualizeDesignerOperation)
        Dim chart = TryCast(FindVisualizeDesignerDashboardItem(dashboard, operation.itemName), DashboardCommon.ChartDashboardItem)
        If chart Is Nothing Then Throw New InvalidOperationException($"Chart dashboard item `{operation.itemName}` was not found.")
        Dim pane = ResolveVisualizeDesignerChartPane(chart, operation)

        If Not String.IsNullOrWhiteSpace(operation.primaryYAxisTitle) Then pane.PrimaryAxisY.Title = operation.primaryYAxisTitle.Trim()
        If Not String.IsNullOrWhiteSpace(operation.secondaryYAxisTitle) Then pane.SecondaryAxisY.Title = operation.secondaryYAxisTitle.Trim()
        If operation.primaryYAxisTitleVisible.HasValue Then pane.PrimaryAxisY.TitleVisible = operation.primaryYAxisTitleVisible.Value
        If operation.secondaryYAxisTitleVisible.HasValue Then pane.SecondaryAxisY.TitleVisible = operation.secondaryYAxisTitleVisible.Value
    End Sub

    ''' <summary>
    ''' The item is declared as DashboardItem, so the casts are needed for the compiler to pick the
    ''' FindRecursive overload for tab containers, tab pages and groups. Without them the general
    ''' overload would be used for every item.
    ''' </summary>
    Private Shared Function FindVisualizeDesignerLayoutNode(dashboard As DashboardCommon.Dashboard, item As DashboardCommon.DashboardItem) As DashboardCommon.DashboardLayoutNode
        If dashboard?.LayoutRoot Is Nothing OrElse item Is Nothing Then Return Nothing
        If TypeOf item Is DashboardCommon.TabContainerDashboardItem Then Return dashboard.LayoutRoot.FindRecursive(CType(item, DashboardCommon.TabContainerDashboardItem))
        If TypeOf item Is DashboardCommon.DashboardTabPage Then Return dashboard.LayoutRoot.FindRecursive(CType(item, DashboardCommon.DashboardTabPage))
        If TypeOf item Is DashboardCommon.DashboardItemGroup Then Return dashboard.LayoutRoot.FindRecursive(CType(item, DashboardCommon.DashboardItemGroup))
        Return dashboard.LayoutRoot.FindRecursive(item)
    End Function

    ''' <summary>
    ''' Reads the repository's non-public DataItems property by reflection. If that property is
    ''' absent or is not enumerable, the result is an empty sequence rather than an error, and
    ''' callers then report the item as not found. ToList takes a snapshot, so later changes to the
    ''' repository do not alter the returned sequence.
    ''' </summary>
    Private Shared Function EnumerateVisualizeDesignerDataItems(item As DashboardCommon.DataDashboardItem) As IEnumerable(Of DashboardCommon.DataItem)
        If item Is Nothing OrElse item.DataItemRepository Is Nothing Then Return Enumerable.Empty(Of DashboardCommon.DataItem)()
        Dim repositoryProperty = DirectCast(item.DataItemRepository, Object).[GetType]().GetProperty("DataItems", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim repositoryItems = TryCast(repositoryProperty?.GetValue(item.DataItemRepository), IEnumerable)
        If repositoryItems Is Nothing Then Return Enumerable.Empty(Of DashboardCommon.DataItem)()
        Return repositoryItems.Cast(Of Object)().OfType(Of DashboardCommon.DataItem)().ToList()
    End Function

    ''' <summary>
    ''' Only one enclosing bracket pair is removed, and only when both ends are present. "[x]"
    ''' becomes "x", "[x" is unchanged, and null becomes an empty string.
    ''' </summary>
    Private Shared Function NormalizeVisualizeDesignerDataItemId(value As String) As String
        Dim result = (If(value, "")).Trim()
        If result.Length >= 2 AndAlso result(0) = "["c AndAlso result(result.Length - 1) = "]"c Then
            result = result.Substring(1, result.Length - 2).Trim()
        End If
        Return result
    End Function

    ' Same-ID resolution deliberately binds to a visible schema field, but only
    ' when that field backs exactly one configuration data item. This preserves
    ' Dashboard designer semantics such as repeated fields differing by grouping
    ' or summary while avoiding a silent choice among duplicate configurations.
    Private Shared Function FindVisualizeDesignerDataItem(item As DashboardCommon.DataDashboardItem, identity As String) As DashboardCommon.DataItem
        ' The original identity, not the normalized one, is passed to the error messages, so users
        ' see exactly what they supplied.
        Dim exactId = NormalizeVisualizeDesignerDataItemId(identity)
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(exactId) Then Return Nothing
        Dim candidates = EnumerateVisualizeDesignerDataItems(item).ToList()
        ' This UniqueId match is ordinal and case-sensitive, unlike the case-insensitive column
        ' map used for grids. "dataitem0" therefore does not match "DataItem0" here and falls
        ' through to the field-name search.
        Dim exactMatches = candidates.Where(Function(candidate) String.Equals(candidate.UniqueId, exactId, StringComparison.Ordinal)).ToList()
        If exactMatches.Count = 1 Then Return exactMatches(0)
        If exactMatches.Count > 1 Then Throw New InvalidOperationException(BuildVisualizeDesignerAmbiguousDataItemMessage(identity, exactMatches))
        ' The fallback compares the bound field name, ignoring case. A field used by two data
        ' items, for example once as a dimension and once as a measure, throws as ambiguous rather
        ' than picking one.
        Dim fieldMatches = candidates.Where(Function(candidate) String.Equals(candidate.DataMember, exactId, StringComparison.OrdinalIgnoreCase)).ToList()
        If fieldMatches.Count = 1 Then Return fieldMatches(0)
        If fieldMatches.Count > 1 Then Throw New InvalidOperationException(BuildVisualizeDesignerAmbiguousDataItemMessage(identity, fieldMatches))
        Return Nothing
    End Function

    Private Shared Function BuildVisualizeDesignerAmbiguousDataItemMessage(identity As String, candidates As IEnumerable(Of DashboardCommon.DataItem)) As String
        ' Each candidate is listed as its ID, data-item type and field, sorted ignoring case, so
        ' the message stays stable from run to run.
        Dim available = String.Join(", ", If(candidates, Enumerable.Empty(Of DashboardCommon.DataItem)()).Select(Function(candidate) $"`{candidate.UniqueId}` ({candidate.[GetType]().Name}, field `{candidate.DataMember}`)").OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase))
        Return $"Data item `{identity}` is ambiguous. Use one exact unbracketed configuration ID: {available}."
    End Function

    Private Shared Function BuildVisualizeDesignerMissingDataItemMessage(item As DashboardCommon.DataDashboardItem, identity As String) As String
        ' Lists every data item in the repository, not just the matches, so the caller can choose
        ' a valid exact ID.
        Dim available = String.Join(", ", EnumerateVisualizeDesignerDataItems(item).Select(Function(candidate) $"`{candidate.UniqueId}` ({candidate.[GetType]().Name}, field `{candidate.DataMember}`)").OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase))
        Return $"Data item `{identity}` was not found on `{item.ComponentName}`. Available configuration IDs: {available}. " &
            "Use an exact ID from this list, or leave dataItemId empty and supply an unambiguous exact dataItemFieldName."
    End Function

    ''' <summary>
    ''' Each setting is applied only when supplied and is checked just before it is written. An
    ''' earlier setting therefore stays applied if a later one throws. An ID takes precedence over a
    ''' field name when choosing the target.
    ''' </summary>
    Private Shared Sub ApplyVisualizeDesignerDataItemConfiguration(dashboard As DashboardCommon.Dashboard, operation As VisualizeDesignerOperation)
        Dim dynamicItem = TryCast(FindVisualizeDesignerDashboardItem(dashboard, operation.itemName), DashboardCommon.DataDashboardItem)
        If dynamicItem Is Nothing Then Throw New InvalidOperationException($"Data-bound dashboard item `{operation.itemName}` was not found.")
        Dim targetId = If(String.IsNullOrWhiteSpace(operation.dataItemId), operation.dataItemFieldName, operation.dataItemId)
        Dim dataItem = FindVisualizeDesignerDataItem(dynamicItem, targetId)
        If dataItem Is Nothing Then Throw New InvalidOperationException(BuildVisualizeDesignerMissingDataItemMessage(dynamicItem, targetId))
        If Not String.IsNullOrWhiteSpace(operation.dataItemSummaryType) Then
            Dim measure = TryCast(dataItem, DashboardCommon.Measure)
            ' The summary type is allowed only on measures, and the date grouping interval below
            ' only on dimensions. Numeric format settings apply to any data item.
            If TypeOf dataItem IsNot DashboardCommon.Measure Then Throw New InvalidOperationException($"Data item `{dataItem.UniqueId}` is not a measure and cannot have a summary type.")
            Dim summaryType As SummaryType
            ' Enum names are parsed ignoring case after trimming. Any name of the SummaryType enum
            ' is accepted.
            If Not [Enum].TryParse(operation.dataItemSummaryType.Trim(), True, summaryType) Then Throw New InvalidOperationException($"Unsupported data-item summary type `{operation.dataItemSummaryType}`.")
            measure.SummaryType = summaryType
        End If
        If Not String.IsNullOrWhiteSpace(operation.dateTimeGroupInterval) Then
            Dim dimension = TryCast(dataItem, DashboardCommon.Dimension)
            If TypeOf dataItem IsNot DashboardCommon.Dimension Then Throw New InvalidOperationException($"Data item `{dataItem.UniqueId}` is not a dimension and cannot have a date grouping interval.")
            Dim interval As DashboardCommon.DateTimeGroupInterval
            If Not [Enum].TryParse(operation.dateTimeGroupInterval.Trim(), True, interval) Then Throw New InvalidOperationException($"Unsupported date grouping interval `{operation.dateTimeGroupInterval}`.")
            dimension.DateTimeGroupInterval = interval
        End If
        If Not String.IsNullOrWhiteSpace(operation.numericFormatType) Then
            Dim formatType As DataItemNumericFormatType
            If Not [Enum].TryParse(operation.numericFormatType.Trim(), True, formatType) Then Throw New InvalidOperationException($"Unsupported numeric format type `{operation.numericFormatType}`.")
            dataItem.NumericFormat.FormatType = formatType
        End If
        If Not String.IsNullOrWhiteSpace(operation.numericUnit) Then
            Dim unit As DataItemNumericUnit
            If Not [Enum].TryParse(operation.numericUnit.Trim(), True, unit) Then Throw New InvalidOperationException($"Unsupported numeric unit `{operation.numericUnit}`.")
            dataItem.NumericFormat.Unit = unit
        End If
        If operation.precision.HasValue Then dataItem.NumericFormat.Precision = operation.precision.Value
        If operation.includeGroupSeparator.HasValue Then dataItem.NumericFormat.IncludeGroupSeparator = operation.includeGroupSeparator.Value
        ' A negative Top N count is ignored entirely. Zero disables Top N and leaves the other Top
        ' N options as they were. A positive count enables it.
        If operation.topNCount.HasValue Then
            If operation.topNCount.Value >= 0 Then
                Dim dimension = TryCast(dataItem, DashboardCommon.Dimension)
                If dimension Is Nothing Then Throw New InvalidOperationException($"Data item `{dataItem.UniqueId}` is not a dimension and cannot have Top N options.")
                If operation.topNCount.Value = 0 Then
                    dimension.TopNOptions.Enabled = False
                Else
                    Dim mode As DashboardCommon.DimensionTopNMode
                    ' The mode defaults to Top when none is given.
                    If Not [Enum].TryParse(If(operation.topNMode, "Top"), True, mode) Then Throw New InvalidOperationException($"Unsupported Top N mode `{operation.topNMode}`.")
                    ' The ranking measure is looked up on the same dashboard item using the same
                    ' ID-then-field rules. A match that is not a measure is treated as not found.
                    Dim measureId = If(String.IsNullOrWhiteSpace(operation.topNMeasureId), operation.topNMeasureField, operation.topNMeasureId)
                    Dim topMeasure = TryCast(FindVisualizeDesignerDataItem(dynamicItem, measureId), DashboardCommon.Measure)
                    If topMeasure Is Nothing Then Throw New InvalidOperationException($"Top N measure `{measureId}` was not found on `{operation.itemName}` or is not a measure.")
                    dimension.TopNOptions.Enabled = True
                    dimension.TopNOptions.Count = operation.topNCount.Value
                    dimension.TopNOptions.Mode = mode
                    dimension.TopNOptions.Measure = topMeasure
                    dimension.TopNOptions.ShowOthers = operation.showOthers
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks one target object and then applies each property mutation to it, in list order.
    ''' Mutations already applied stay applied if a later one throws.
    ''' </summary>
    Private Shared Sub ApplyVisualizeDesignerProperties(
        dashboard As DashboardCommon.Dashboard,
        operation As VisualizeDesignerOperation)

        ' Unlike the other Apply methods, this one checks for a null dashboard and a null
        ' operation before using them.
        If dashboard Is Nothing OrElse operation Is Nothing Then
            Throw New InvalidOperationException("A dashboard and property operation are required.")
        End If

        Dim target As Object
        ' A blank item name or the word "dashboard" targets the dashboard itself. Because of this,
        ' an item named "dashboard" cannot be addressed by its name here.
        If String.IsNullOrWhiteSpace(operation.itemName) OrElse
            String.Equals(operation.itemName.Trim(), "dashboard", StringComparison.OrdinalIgnoreCase) Then
            target = dashboard
        Else
            target = FindVisualizeDesignerDashboardItem(dashboard, operation.itemName)
            If target Is Nothing Then
                Throw New InvalidOperationException(
                    $"Dashboard property target `{operation.itemName}` was not found.")
            End If
        End If

        Dim dataItemId = If(
            String.IsNullOrWhiteSpace(operation.dataItemId),
            operation.dataItemFieldName,
            operation.dataItemId)

        ' A data-item ID or field name narrows the target from the dashboard item to one of its
        ' data items. This is allowed only when the item is data-bound.
        If Not String.IsNullOrWhiteSpace(dataItemId) Then
            Dim dynamicItem = TryCast(target, DashboardCommon.DataDashboardItem)
            If dynamicItem Is Nothing Then
                Throw New InvalidOperationException(
                    $"Dashboard property target `{operation.itemName}` is not data-bound.")
            End If

            target = FindVisualizeDesignerDataItem(dynamicItem, dataItemId)
            If target Is Nothing Then
                Throw New InvalidOperationException(
                    BuildVisualizeDesignerMissingDataItemMessage(dynamicItem, dataItemId))
            End If
        End If

        Dim mutations = If(
            operation.properties,
            New List(Of VisualizeDesignerPropertyMutation)())

        ' An empty or missing property list is rejected, so a set_properties operation can never
        ' pass without changing something.
        If mutations.Count = 0 Then
            Throw New InvalidOperationException(
                "set_properties requires at least one property mutation.")
        End If

        For Each mutation In mutations
            ApplyVisualizeDesignerProperty(target, mutation)
        Next
    End Sub

#End Region

End Class
