' Validates and applies the designer's dashboard operations against a DevExpress Dashboard. The
' Validate helpers add readable messages to a shared issues list and never throw.
' ApplyVisualizeDesignerOperation picks a branch from the trimmed, lowercased operation name and
' throws InvalidOperationException when an item, enum value or operation is unknown. Most add
' branches follow one order: give the item a unique component name and a title, add it to
' dashboard.Items, bind data, apply any requested numeric formatting, then place it in a tab if
' one was asked for. ValidateNewItemIdentity adds to the knownItems set it is given, so steps must
' be validated in order.
Option Compare Text
Imports DevExpress.DashboardCommon
Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Reports at most one issue for a step that names a tab container, a tab page or both. An
    ''' unknown container stops the check early. Otherwise it counts the distinct page sets in
    ''' knownTabPages whose key matches the container (ignoring case) and that contain the tab. For
    ''' example, tab `Sales` with no container, found under both `Tabs1` and `Tabs2`, gives a count
    ''' of 2 and the "must set containerItemName" issue. When either name is set, knownTabPages must
    ''' not be Nothing.
    ''' </summary>
    Private Shared Sub ValidateVisualizeDesignerInlineTabPlacement(operationIndex As Integer,
                                                                   operation As VisualizeDesignerOperation,
                                                                   knownTabContainers As ISet(Of String),
                                                                   knownTabPages As IDictionary(Of String, HashSet(Of String)),
                                                                   issues As List(Of String))
        ' The null-conditional reads let a Nothing operation count as "no placement requested", so
        ' it returns early.
        Dim containerName = (If(operation?.containerItemName, "")).Trim()
        Dim tabName = (If(operation?.tabName, "")).Trim()
        If String.IsNullOrWhiteSpace(containerName) AndAlso String.IsNullOrWhiteSpace(tabName) Then
            Return
        End If

        If Not String.IsNullOrWhiteSpace(containerName) AndAlso
           (knownTabContainers Is Nothing OrElse Not knownTabContainers.Contains(containerName)) Then
            issues.Add($"Dashboard step {operationIndex} references an unknown standard tab container `{containerName}`.")
            Return
        End If

        ' A blank containerName or tabName drops that filter. With only a container named, the
        ' count is 1 when that key exists and 0 when it does not. Tab matching uses each HashSet's
        ' own comparer, and Distinct compares the set instances themselves.
        Dim matchingContainerCount = (From pair In knownTabPages
                                      Where String.IsNullOrWhiteSpace(containerName) OrElse
                                            String.Equals(pair.Key, containerName, StringComparison.OrdinalIgnoreCase)
                                      Where String.IsNullOrWhiteSpace(tabName) OrElse
                                            pair.Value.Contains(tabName)
                                      Select pair.Value).Distinct().Count()

        ' A count of 0 covers a known container that lacks the tab, and a tab that no container
        ' holds.
        If matchingContainerCount = 0 Then
            issues.Add($"Dashboard step {operationIndex} cannot resolve tab `{tabName}` in `{containerName}` for direct item placement.")
        ElseIf matchingContainerCount > 1 Then
            issues.Add($"Dashboard step {operationIndex} must set containerItemName because tab `{tabName}` exists in more than one native tab container.")
        End If
    End Sub

    ''' <summary>
    ''' Blank values count as "not set" and are accepted. Any other value is trimmed and parsed into
    ''' TEnum, ignoring case. Enum.TryParse also accepts numeric text, so "3" passes even when no
    ''' member has that value. The message quotes the value as the caller gave it, untrimmed.
    ''' </summary>
    Private Shared Sub ValidateOptionalEnum(Of TEnum As Structure)(operationIndex As Integer,
                                                                     propertyName As String,
                                                                     value As String,
                                                                     issues As List(Of String))
        Dim parsed As TEnum = Nothing
        If Not String.IsNullOrWhiteSpace(value) AndAlso
           Not [Enum].TryParse(value.Trim(), True, parsed) Then
            issues.Add($"Dashboard step {operationIndex} has unsupported {propertyName} `{value}`.")
        End If
    End Sub

    ''' <summary>
    ''' Maps the accepted position words, ignoring case and surrounding spaces, to one of four
    ''' names. For example, " After " becomes "Below". Unknown or Nothing input returns an empty
    ''' string, so callers can test for "" to reject it.
    ''' </summary>
    Private Shared Function NormalizeVisualizeDesignerLayoutPosition(value As String) As String
        Select Case (If(value, "")).Trim().ToLowerInvariant()
            Case "above", "before"
                Return "Above"
            Case "below", "after"
                Return "Below"
            Case "left"
                Return "Left"
            Case "right"
                Return "Right"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Accepts one alternate spelling of the pie label type, ignoring case, and returns the
    ''' spelling the enum uses. Any other input is returned trimmed and unchanged, so the enum parse
    ''' later decides whether it is valid.
    ''' </summary>
    Private Shared Function NormalizeVisualizeDesignerPieValueType(value As String) As String
        Dim normalized = (If(value, "")).Trim()
        If String.Equals(normalized, "ArgumentAndValueAndPercent", StringComparison.OrdinalIgnoreCase) Then
            Return "ArgumentValueAndPercent"
        End If
        Return normalized
    End Function

    ''' <summary>
    ''' Requires a non-blank itemName that no earlier item uses. Both the normalized and the trimmed
    ''' form are checked and then recorded, so a later step that spells the same name either way is
    ''' flagged as a duplicate. The operation must not be Nothing.
    ''' </summary>
    Private Shared Sub ValidateNewItemIdentity(operationIndex As Integer,
                                               operation As VisualizeDesignerOperation,
                                               knownItems As HashSet(Of String),
                                               issues As List(Of String))
        If String.IsNullOrWhiteSpace(operation.itemName) Then
            issues.Add($"Dashboard step {operationIndex} needs a stable itemName.")
            Return
        End If

        Dim normalizedName = NormalizeDashboardComponentName(operation.itemName)
        If knownItems.Contains(normalizedName) OrElse knownItems.Contains(operation.itemName.Trim()) Then
            issues.Add($"Dashboard step {operationIndex} duplicates existing item `{operation.itemName.Trim()}`.")
            Return
        End If
        knownItems.Add(normalizedName)
        knownItems.Add(operation.itemName.Trim())
    End Sub

    ''' <summary>
    ''' Applies one step to a live dashboard. Names in ExtendedVisualizeOperations go to the
    ''' extended handler first, so they override any Case below with the same name. An unmatched
    ''' name throws and quotes the original spelling.
    ''' </summary>
    Private Sub ApplyVisualizeDesignerOperation(dashboard As Dashboard, operation As VisualizeDesignerOperation)
        Dim operationName = (If(operation.operation, "")).Trim().ToLowerInvariant()
        If ExtendedVisualizeOperations.Contains(operationName) Then
            ApplyExtendedVisualizeOperation(dashboard, operation)
            Return
        End If

        Select Case operationName
            Case "clear_dashboard"
                ' Empties dashboard.Items and dashboard.Groups only. Data sources and calculated
                ' fields remain.
                dashboard.Items.Clear()
                dashboard.Groups.Clear()
            Case "set_dashboard_title"
                ' operation.title must not be Nothing here, because Trim would throw. Setting any
                ' title also makes the title visible.
                dashboard.Title.Text = operation.title.Trim()
                dashboard.Title.Visible = True
            Case "add_calculated_field"
                ApplyVisualizeDesignerCalculatedField(dashboard, operation)
            Case "remove_item"
                Dim item = FindVisualizeDesignerDashboardItem(dashboard, operation.itemName)
                If item Is Nothing Then
                    Throw New InvalidOperationException($"Dashboard item `{operation.itemName}` was not found.")
                End If
                ' Each kind of item is removed from the collection that owns it: groups from
                ' dashboard.Groups, tab pages from their parent tab container, and everything else
                ' from dashboard.Items.
                Dim group = TryCast(item, DashboardItemGroup)
                Dim tabPage = TryCast(item, DashboardTabPage)
                If group IsNot Nothing Then
                    dashboard.Groups.Remove(group)
                ElseIf tabPage IsNot Nothing AndAlso TypeOf tabPage.ParentContainer Is TabContainerDashboardItem Then
                    DirectCast(tabPage.ParentContainer, TabContainerDashboardItem).TabPages.Remove(tabPage)
                Else
                    dashboard.Items.Remove(item)
                End If
            Case "set_item_caption"
                Dim item = FindVisualizeDesignerDashboardItem(dashboard, operation.itemName)
                If item Is Nothing Then
                    Throw New InvalidOperationException($"Dashboard item `{operation.itemName}` was not found.")
                End If
                ' The caption is the item's Name. The ComponentName used for lookups does not
                ' change.
                item.Name = operation.title.Trim()
            Case "execute_native_command"
                ApplyNativeVisualizeDesignerCommand(dashboard, operation)
            Case "bind_native_item"
                ApplyNativeVisualizeDesignerDataBindings(dashboard, operation)
                ' The item is looked up again after binding. TryCast gives Nothing for items that
                ' are not DataDashboardItem, and the formatting helper then returns without doing
                ' anything.
                ApplyVisualizeDesignerRequestedNumericFormatting(TryCast(FindVisualizeDesignerDashboardItem(dashboard, operation.itemName), DataDashboardItem), operation)
                ApplyVisualizeDesignerInlineTabPlacement(dashboard, operation)
            Case "add_group"
                ' The group is added to dashboard.Groups before its members are looked up. When a
                ' listed member is missing, the exception is thrown after the group has already
                ' been added. RebuildLayout runs only after every member has been added.
                Dim group As New DashboardItemGroup() With {
                    .ComponentName = CreateUniqueDashboardComponentName(dashboard, operation.itemName, Nothing),
                    .Name = ResolveDashboardItemTitle(operation),
                    .ShowCaption = operation.showCaption
                }
                dashboard.Groups.Add(group)
                For Each itemName In NormalizeFieldList(operation.itemNames)
                    Dim item = FindVisualizeDesignerDashboardItem(dashboard, itemName)
                    If item Is Nothing Then
                        Throw New InvalidOperationException($"Dashboard group item `{itemName}` was not found.")
                    End If
                    group.Add(item)
                Next
                dashboard.RebuildLayout()
            Case "add_tab_container"
                ApplyVisualizeDesignerTabContainer(dashboard, operation)
            Case "add_tab_page"
                ApplyVisualizeDesignerTabPage(dashboard, operation)
            Case "place_item_in_tab"
                ApplyVisualizeDesignerItemToTab(dashboard, operation)
            Case "move_item"
                ApplyVisualizeDesignerItemMove(dashboard, operation)
            Case "set_layout_weights"
                ApplyVisualizeDesignerLayoutWeights(dashboard, operation)
            Case "configure_data_item"
                ApplyVisualizeDesignerDataItemConfiguration(dashboard, operation)
            Case "configure_grid_columns"
                ApplyVisualizeDesignerGridColumns(dashboard, operation)
            Case "set_card_layout_template"
                ApplyVisualizeDesignerCardLayoutTemplate(dashboard, operation)
            Case "add_chart_series"
                ApplyVisualizeDesignerChartSeries(dashboard, operation)
            Case "configure_chart_axes"
                ApplyVisualizeDesignerChartAxes(dashboard, operation)
            Case "set_properties"
                ApplyVisualizeDesignerProperties(dashboard, operation)
            Case "set_item_filter"
                ApplyVisualizeDesignerItemFilter(dashboard, operation)
            Case "set_pie_labels"
                ' TryCast makes an item that exists but is not a pie fail with the same "not
                ' found" message.
                Dim pie = TryCast(FindVisualizeDesignerDashboardItem(dashboard, operation.itemName), PieDashboardItem)
                If pie Is Nothing Then
                    Throw New InvalidOperationException($"Pie dashboard item `{operation.itemName}` was not found.")
                End If
                ApplyVisualizeDesignerPiePresentation(pie, operation)
            Case "add_text"
                ' Text and image items carry no data bindings, so they only get a name, a title
                ' and a tab placement.
                Dim textItem As New TextBoxDashboardItem() With {
                    .ComponentName = CreateUniqueDashboardComponentName(dashboard, operation.itemName, Nothing),
                    .Name = ResolveDashboardItemTitle(operation),
                    .Text = operation.text,
                    .ShowCaption = operation.showCaption
                }
                dashboard.Items.Add(textItem)
                ApplyVisualizeDesignerInlineTabPlacement(dashboard, operation)
            Case "add_image"
                Dim imageItem As New ImageDashboardItem() With {
                    .ComponentName = CreateUniqueDashboardComponentName(dashboard, operation.itemName, Nothing),
                    .Name = ResolveDashboardItemTitle(operation),
                    .ShowCaption = operation.showCaption,
                    .ImageAltText = (If(operation.imageAltText, "")).Trim()
                }
                dashboard.Items.Add(imageItem)
                ApplyVisualizeDesignerInlineTabPlacement(dashboard, operation)
            Case "add_choropleth_map"
                ' The map is added before binding, because binding is given only the dashboard and
                ' the operation, not the item.
                Dim choroplethMap As New ChoroplethMapDashboardItem() With {
                    .ComponentName = CreateUniqueDashboardComponentName(dashboard, operation.itemName, Nothing),
                    .Name = ResolveDashboardItemTitle(operation),
                    .ShowCaption = operation.showCaption
                }
                dashboard.Items.Add(choroplethMap)
                ApplyNativeVisualizeDesignerDataBindings(dashboard, operation)
                ApplyVisualizeDesignerRequestedNumericFormatting(choroplethMap, operation)
                ' The predefined area is parsed ignoring case. The area, attribute and tooltip
                ' settings are each changed only when given, so a blank value keeps the item's
                ' default.
                If Not String.IsNullOrWhiteSpace(operation.mapArea) Then
                    Dim parsedArea As ShapefileArea
                    If Not [Enum].TryParse(operation.mapArea.Trim(), True, parsedArea) Then
                        Throw New InvalidOperationException($"Unsupported predefined map area `{operation.mapArea}`.")
                    End If
                    choroplethMap.Area = parsedArea
                End If
                If Not String.IsNullOrWhiteSpace(operation.mapAttributeName) Then
                    choroplethMap.AttributeName = operation.mapAttributeName.Trim()
                End If
                If Not String.IsNullOrWhiteSpace(operation.mapTooltipAttributeName) Then
                    choroplethMap.TooltipAttributeName = operation.mapTooltipAttributeName.Trim()
                End If
                ApplyVisualizeDesignerInlineTabPlacement(dashboard, operation)
            Case "add_chart"
                ' Chart, grid, card, gauge, pie and treemap items have their own builders. They
                ' then follow the same add, format and place order as
                ' AddAndBindVisualizeDesignerItem, but without its separate binding call.
                Dim chartItem = CreateVisualizeDesignerChart(dashboard, operation)
                dashboard.Items.Add(chartItem)
                ApplyVisualizeDesignerRequestedNumericFormatting(chartItem, operation)
                ApplyVisualizeDesignerInlineTabPlacement(dashboard, operation)
            Case "add_scatter_chart"
                AddAndBindVisualizeDesignerItem(dashboard, New ScatterChartDashboardItem(), operation)
            Case "add_grid"
                Dim gridItem = CreateVisualizeDesignerGrid(dashboard, operation)
                dashboard.Items.Add(gridItem)
                ApplyVisualizeDesignerRequestedNumericFormatting(gridItem, operation)
                ApplyVisualizeDesignerInlineTabPlacement(dashboard, operation)
            Case "add_pivot"
                AddAndBindVisualizeDesignerItem(dashboard, New PivotDashboardItem(), operation)
            Case "add_card"
                Dim cardItem = CreateVisualizeDesignerCard(dashboard, operation)
                dashboard.Items.Add(cardItem)
                ApplyVisualizeDesignerRequestedNumericFormatting(cardItem, operation)
                ApplyVisualizeDesignerInlineTabPlacement(dashboard, operation)
            Case "add_gauge"
                Dim gaugeItem = CreateVisualizeDesignerGauge(dashboard, operation)
                dashboard.Items.Add(gaugeItem)
                ApplyVisualizeDesignerRequestedNumericFormatting(gaugeItem, operation)
                ApplyVisualizeDesignerInlineTabPlacement(dashboard, operation)
            Case "add_pie"
                Dim pieItem = CreateVisualizeDesignerPie(dashboard, operation)
                dashboard.Items.Add(pieItem)
                ApplyVisualizeDesignerRequestedNumericFormatting(pieItem, operation)
                ApplyVisualizeDesignerInlineTabPlacement(dashboard, operation)
            Case "add_treemap"
                Dim treemapItem = CreateVisualizeDesignerTreemap(dashboard, operation)
                dashboard.Items.Add(treemapItem)
                ApplyVisualizeDesignerRequestedNumericFormatting(treemapItem, operation)
                ApplyVisualizeDesignerInlineTabPlacement(dashboard, operation)
            Case "add_geo_point_map"
                AddAndBindVisualizeDesignerItem(dashboard, New GeoPointMapDashboardItem(), operation)
            Case "add_bubble_map"
                AddAndBindVisualizeDesignerItem(dashboard, New BubbleMapDashboardItem(), operation)
            Case "add_pie_map"
                AddAndBindVisualizeDesignerItem(dashboard, New PieMapDashboardItem(), operation)
            Case "add_bound_image"
                AddAndBindVisualizeDesignerItem(dashboard, New BoundImageDashboardItem(), operation)
            Case "add_combo_filter"
                ' The combo filter gets no numeric formatting step, unlike the other add branches.
                dashboard.Items.Add(CreateVisualizeDesignerComboFilter(dashboard, operation))
                ApplyVisualizeDesignerInlineTabPlacement(dashboard, operation)
            Case "add_list_filter"
                AddAndBindVisualizeDesignerItem(dashboard, New ListBoxDashboardItem(), operation)
            Case "add_tree_filter"
                AddAndBindVisualizeDesignerItem(dashboard, New TreeViewDashboardItem(), operation)
            Case "add_date_filter"
                AddAndBindVisualizeDesignerItem(dashboard, New DateFilterDashboardItem(), operation)
            Case "add_range_filter"
                AddAndBindVisualizeDesignerItem(dashboard, New RangeFilterDashboardItem(), operation)
            Case Else
                Throw New InvalidOperationException($"Unsupported dashboard operation `{operation.operation}`.")
        End Select
    End Sub

    ''' <summary>
    ''' Shared path for native items that need no builder of their own. It checks its arguments and
    ''' then sets the unique component name, title and caption flag. Binding is given only the
    ''' dashboard and the operation, so the item is added before it. Formatting and tab placement
    ''' run last, once the bindings exist.
    ''' </summary>
    Private Sub AddAndBindVisualizeDesignerItem(dashboard As Dashboard,
                                                item As DataDashboardItem,
                                                operation As VisualizeDesignerOperation)
        If dashboard Is Nothing OrElse item Is Nothing OrElse operation Is Nothing Then
            Throw New InvalidOperationException("A dashboard, native item, and operation are required.")
        End If

        item.ComponentName = CreateUniqueDashboardComponentName(dashboard, operation.itemName, Nothing)
        item.Name = ResolveDashboardItemTitle(operation)
        item.ShowCaption = operation.showCaption
        dashboard.Items.Add(item)
        ApplyNativeVisualizeDesignerDataBindings(dashboard, operation)
        ApplyVisualizeDesignerRequestedNumericFormatting(item, operation)
        ApplyVisualizeDesignerInlineTabPlacement(dashboard, operation)
    End Sub

    ''' <summary>
    ''' Applies only the numeric settings the step actually requested, to every Measure in the item.
    ''' If all four are unset it returns at once. For example, a step with only precision = 2 sets
    ''' Precision on each measure and leaves FormatType, Unit and IncludeGroupSeparator unchanged.
    ''' </summary>
    Private Shared Sub ApplyVisualizeDesignerRequestedNumericFormatting(item As DataDashboardItem, operation As VisualizeDesignerOperation)
        If item Is Nothing OrElse operation Is Nothing Then
            Return
        End If
        If String.IsNullOrWhiteSpace(operation.numericFormatType) AndAlso
           String.IsNullOrWhiteSpace(operation.numericUnit) AndAlso
           Not operation.precision.HasValue AndAlso
           Not operation.includeGroupSeparator.HasValue Then
            Return
        End If

        ' Both enums are parsed before the loop, so a bad format type or unit throws before any
        ' measure is changed. Parsing trims the text and ignores case.
        Dim parsedFormatType As DataItemNumericFormatType
        If Not String.IsNullOrWhiteSpace(operation.numericFormatType) AndAlso
           Not [Enum].TryParse(operation.numericFormatType.Trim(), True, parsedFormatType) Then
            Throw New InvalidOperationException($"Unsupported numeric format type `{operation.numericFormatType}`.")
        End If

        Dim parsedUnit As DataItemNumericUnit
        If Not String.IsNullOrWhiteSpace(operation.numericUnit) AndAlso
           Not [Enum].TryParse(operation.numericUnit.Trim(), True, parsedUnit) Then
            Throw New InvalidOperationException($"Unsupported numeric unit `{operation.numericUnit}`.")
        End If

        ' Non-measure data items, such as dimensions, are skipped. An item with no measures is
        ' left unchanged.
        For Each measure As Measure In EnumerateVisualizeDesignerDataItems(item).OfType(Of Measure)()
            If Not String.IsNullOrWhiteSpace(operation.numericFormatType) Then
                measure.NumericFormat.FormatType = parsedFormatType
            End If
            If Not String.IsNullOrWhiteSpace(operation.numericUnit) Then
                measure.NumericFormat.Unit = parsedUnit
            End If
            If operation.precision.HasValue Then
                measure.NumericFormat.Precision = operation.precision.Value
            End If
            If operation.includeGroupSeparator.HasValue Then
                measure.NumericFormat.IncludeGroupSeparator = operation.includeGroupSeparator.Value
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds or updates a calculated field, but only on a DashboardObjectDataSource. Any other data
    ''' source type gives an "unsupported" error. A field whose name matches, ignoring case, is
    ''' updated in place, so repeating the step never creates duplicates.
    ''' </summary>
    Private Sub ApplyVisualizeDesignerCalculatedField(dashboard As Dashboard, operation As VisualizeDesignerOperation)
        Dim dataSource = TryCast(ResolveVisualizeDesignerDataSourceSchema(dashboard, operation.dataSourceName).DataSource,
                                 DashboardObjectDataSource)
        If dataSource Is Nothing Then
            Throw New InvalidOperationException($"Data source `{operation.dataSourceName}` does not support native calculated fields.")
        End If
        Dim dataType As CalculatedFieldType
        ' A Nothing type defaults to Decimal, but an empty string fails to parse and throws. The
        ' parse ignores case.
        If Not [Enum].TryParse(If(operation.calculatedFieldType, "Decimal"), True, dataType) Then
            Throw New InvalidOperationException($"Calculated field type `{operation.calculatedFieldType}` is unsupported.")
        End If
        ' calculatedFieldName and calculatedFieldExpression must not be Nothing, because Trim
        ' would throw.
        Dim displayName = operation.calculatedFieldName.Trim()
        Dim calculatedField = dataSource.CalculatedFields.FirstOrDefault(
            Function(candidate) String.Equals(candidate.Name, displayName, StringComparison.OrdinalIgnoreCase))
        If calculatedField Is Nothing Then
            calculatedField = New CalculatedField()
            dataSource.CalculatedFields.Add(calculatedField)
        End If
        ' The name is reassigned even on a match, so a step that changes only the name's casing
        ' renames the field to the new casing.
        calculatedField.Name = displayName
        calculatedField.Expression = operation.calculatedFieldExpression.Trim()
        calculatedField.DataType = dataType
        ' A Nothing DataMember is stored as an empty string.
        calculatedField.DataMember = (If(operation.calculatedFieldDataMember, "")).Trim()
    End Sub

End Class
