' Turns designer operations into changes on a DevExpress dashboard: master-filter settings,
' geo-point map coordinates and tooltips, filter-item dimensions, tab containers and pages,
' placing items on tabs, moving layout nodes and setting sibling weights. Each method reads names
' and flags from a VisualizeDesignerOperation and resolves them to dashboard items through
' FindVisualizeDesignerDashboardItem. Any failed check throws InvalidOperationException. The tab
' and layout methods call dashboard.RebuildLayout after changing the structure, and the layout
' methods also call it first so that node lookups see the current items. Inline tab placement
' resolves exactly one container, then hands a narrowed operation to
' ApplyVisualizeDesignerItemToTab, which does the actual placement.
Option Compare Text

Imports System.IO

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Shared Sub ApplyVisualizeDesignerInteractivity(
            options As DevExpress.DashboardCommon.DashboardItemInteractivityOptions,
            operation As VisualizeDesignerOperation)
        ' A missing options object or operation makes this a no-op rather than an error.
        If options Is Nothing OrElse operation Is Nothing Then
            Return
        End If

        ' The flag is copied even when it is False, so disabling a master filter takes effect
        ' before the early return. MasterFilterMode is left as it was in that case.
        options.IsMasterFilter = operation.masterFilter
        If Not operation.masterFilter Then
            Return
        End If

        Dim mode As DevExpress.DashboardCommon.DashboardItemMasterFilterMode
        ' A null mode parses as "Single", and parsing ignores case, so "multiple" gives Multiple.
        ' Unparseable text, or an explicit None, is forced to Single so an enabled master filter
        ' never ends up with mode None.
        If Not [Enum].TryParse(If(operation.masterFilterMode, "Single"), True, mode) OrElse mode = DevExpress.DashboardCommon.DashboardItemMasterFilterMode.None Then
            mode = DevExpress.DashboardCommon.DashboardItemMasterFilterMode.Single
        End If

        options.MasterFilterMode = mode
    End Sub

    Private Shared Function ResolveVisualizeDesignerRoleField(
            explicitField As String,
            fallbackFields As IList(Of String),
            fallbackIndex As Integer) As String
        ' An explicit field wins after trimming. For example, "  Lat " returns "Lat".
        Dim normalizedExplicitField = If(explicitField, "").Trim()
        If Not String.IsNullOrWhiteSpace(normalizedExplicitField) Then
            Return normalizedExplicitField
        End If

        ' The positional fallback is returned as stored, without trimming. With fallbackFields
        ' ["A","B"], index 1 gives "B", while index 2 or -1 falls through to "".
        If fallbackFields IsNot Nothing AndAlso fallbackIndex >= 0 AndAlso fallbackIndex < fallbackFields.Count Then
            Return fallbackFields(fallbackIndex)
        End If

        Return ""
    End Function

    Private Shared Sub ApplyNativeVisualizeDesignerGeoCoordinates(
            mapItem As DevExpress.DashboardCommon.GeoPointMapDashboardItemBase,
            schema As VisualizeDesignerDataSourceSchema,
            operation As VisualizeDesignerOperation,
            dimensions As IList(Of String))
        ' Latitude defaults to the first dimension and longitude to the second. With dimensions
        ' ["Lat","Lon"] and no explicit fields, the map gets Lat/Lon. With only one dimension and
        ' no explicit longitude, longitude resolves to "" and the check below throws.
        Dim latitudeField = ResolveVisualizeDesignerRoleField(operation.latitudeField, dimensions, 0)
        Dim longitudeField = ResolveVisualizeDesignerRoleField(operation.longitudeField, dimensions, 1)
        If String.IsNullOrWhiteSpace(latitudeField) OrElse String.IsNullOrWhiteSpace(longitudeField) Then
            Throw New InvalidOperationException("A native geographic point map needs latitude and longitude dimension fields.")
        End If

        ' These assignments replace whatever coordinate dimensions the map already had.
        mapItem.Latitude = CreateVisualizeDesignerDimension(schema, latitudeField)
        mapItem.Longitude = CreateVisualizeDesignerDimension(schema, longitudeField)
    End Sub

    Private Shared Sub ApplyNativeVisualizeDesignerMapTooltips(
            mapItem As DevExpress.DashboardCommon.GeoPointMapDashboardItemBase,
            schema As VisualizeDesignerDataSourceSchema,
            dimensionFields As IEnumerable(Of String),
            measureFields As IEnumerable(Of String),
            summaryType As DevExpress.DashboardCommon.SummaryType)
        ' Both tooltip collections are cleared first, so applying the operation again replaces the
        ' tooltips instead of appending to them. A null field list leaves its collection empty.
        mapItem.TooltipDimensions.Clear()
        ' The measure tooltips are reached through a cast to MapDashboardItem, and every measure
        ' is created with the same summaryType.
        DirectCast(mapItem, DevExpress.DashboardCommon.MapDashboardItem).TooltipMeasures.Clear()
        For Each field In If(dimensionFields, Enumerable.Empty(Of String)())
            mapItem.TooltipDimensions.Add(CreateVisualizeDesignerDimension(schema, field))
        Next

        For Each field In If(measureFields, Enumerable.Empty(Of String)())
            DirectCast(mapItem, DevExpress.DashboardCommon.MapDashboardItem).TooltipMeasures.Add(CreateVisualizeDesignerMeasure(schema, field, summaryType))
        Next
    End Sub

    Private Shared Sub ApplyNativeVisualizeDesignerFilterDimensions(
            collection As DevExpress.DashboardCommon.DimensionCollection,
            schema As VisualizeDesignerDataSourceSchema,
            fields As IEnumerable(Of String))
        ' The collection is cleared before the fields are added. The emptiness check runs after
        ' the clear, so a failing call leaves the collection empty.
        collection.Clear()
        For Each field In If(fields, Enumerable.Empty(Of String)())
            collection.Add(CreateVisualizeDesignerDimension(schema, field))
        Next

        If collection.Count = 0 Then
            Throw New InvalidOperationException("A native filter item needs at least one dimension field.")
        End If
    End Sub

    Private Sub ApplyVisualizeDesignerTabContainer(
            dashboard As DevExpress.DashboardCommon.Dashboard,
            operation As VisualizeDesignerOperation)
        ' Items are resolved by name before anything is added, so a missing item throws while the
        ' dashboard is still unchanged.
        Dim fields = NormalizeFieldList(operation.itemNames)
        ' The page names are computed from the same normalized itemNames list, so page index i
        ' lines up with item index i.
        Dim tabNames = ResolveVisualizeDesignerTabPageNames(operation)
        Dim items = fields.Select(Function(field) FindVisualizeDesignerDashboardItem(dashboard, field)).ToList()
        If items.Any(Function(item) item Is Nothing) Then
            Throw New InvalidOperationException("One or more tab items are no longer available.")
        End If

        Dim container = New DevExpress.DashboardCommon.TabContainerDashboardItem() With {
            .ComponentName = CreateUniqueDashboardComponentName(dashboard, operation.itemName, Nothing),
            .Name = ResolveDashboardItemTitle(operation),
            .ShowCaption = operation.showCaption
        }
        dashboard.Items.Add(container)

        ' The first page is created outside the loop and reused at index 0. The loop always runs
        ' at least once because the page count is at least 1.
        Dim firstPage = container.CreateTabPage()
        For index = 0 To tabNames.Count - 1
            Dim page = If(index = 0, firstPage, container.CreateTabPage())
            page.Name = tabNames(index)
            ' Extra tab names beyond the item count still produce pages, but those pages stay
            ' empty.
            If index < items.Count Then
                page.Add(items(index))
            End If
        Next

        dashboard.RebuildLayout()
    End Sub

    ''' <summary>
    ''' There are max(1, items, tabNames) pages. Each index uses its tab name if it is non-blank,
    ''' otherwise the item name without its extension, otherwise "Page n". For example, itemNames
    ''' ["Sales.chart","Map"] with tabNames ["Overview"] gives ["Overview","Map"], and two empty
    ''' lists give ["Page 1"].
    ''' </summary>
    Private Shared Function ResolveVisualizeDesignerTabPageNames(operation As VisualizeDesignerOperation) As List(Of String)
        Dim itemNames = NormalizeFieldList(operation.itemNames)
        Dim tabNames = NormalizeFieldList(operation.tabNames)
        Dim tabCount = Math.Max(1, Math.Max(itemNames.Count, tabNames.Count))
        Return Enumerable.Range(0, tabCount).Select(
            Function(index)
                If index < tabNames.Count AndAlso Not String.IsNullOrWhiteSpace(tabNames(index)) Then
                    Return tabNames(index)
                End If

                If index < itemNames.Count AndAlso Not String.IsNullOrWhiteSpace(itemNames(index)) Then
                    Return Path.GetFileNameWithoutExtension(itemNames(index))
                End If

                Return $"Page {index + 1}"
            End Function).ToList()
    End Function

    Private Sub ApplyVisualizeDesignerTabPage(
            dashboard As DevExpress.DashboardCommon.Dashboard,
            operation As VisualizeDesignerOperation)
        ' Both component names and captions of existing tab containers are collected,
        ' case-insensitively, so itemName can address a container by either name.
        Dim knownTabContainers = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each tabContainer In dashboard.Items.Cast(Of DevExpress.DashboardCommon.DashboardItem)().OfType(Of DevExpress.DashboardCommon.TabContainerDashboardItem)()
            If Not String.IsNullOrWhiteSpace(tabContainer.ComponentName) Then
                knownTabContainers.Add(tabContainer.ComponentName)
            End If

            If Not String.IsNullOrWhiteSpace(tabContainer.Name) Then
                knownTabContainers.Add(tabContainer.Name)
            End If
        Next

        ' An explicit containerItemName wins. Otherwise itemName is used, but only when it names a
        ' known tab container.
        Dim containerItemName = ResolveVisualizeDesignerTabPageContainerName(operation, knownTabContainers)
        Dim container = TryCast(FindVisualizeDesignerDashboardItem(dashboard, containerItemName), DevExpress.DashboardCommon.TabContainerDashboardItem)
        If container Is Nothing Then
            Throw New InvalidOperationException($"Standard tab container `{containerItemName}` was not found.")
        End If

        Dim tabName = ResolveVisualizeDesignerTabPageName(operation, containerItemName)
        If String.IsNullOrWhiteSpace(tabName) Then
            Throw New InvalidOperationException("A native tab page needs a tabName.")
        End If

        ' A page matches when its Name or its ComponentName equals the requested tab name,
        ' ignoring case.
        Dim pages = container.TabPages.Cast(Of DevExpress.DashboardCommon.DashboardTabPage)().Where(
            Function(candidate)
                Return candidate IsNot Nothing AndAlso
                    (String.Equals(candidate.Name, tabName, StringComparison.OrdinalIgnoreCase) OrElse
                     String.Equals(candidate.ComponentName, tabName, StringComparison.OrdinalIgnoreCase))
            End Function).ToList()
        ' More than one matching page is always a conflict. A single match is treated as an
        ' existing tab only when some dashboard item also carries that name. A match with no such
        ' item is reused below and renamed.
        If pages.Count > 1 OrElse
                (pages.Count = 1 AndAlso dashboard.Items.Cast(Of DevExpress.DashboardCommon.DashboardItem)().Any(
                 Function(item) item IsNot Nothing AndAlso
                     (String.Equals(item.Name, tabName, StringComparison.OrdinalIgnoreCase) OrElse
                      String.Equals(item.ComponentName, tabName, StringComparison.OrdinalIgnoreCase)))) Then
            Throw New InvalidOperationException($"Tab `{tabName}` already exists in `{containerItemName}`.")
        End If

        Dim page = pages.SingleOrDefault()
        ' A container holding only one page named "Page 1" that is not itself listed in
        ' dashboard.Items has that page taken over. For example, a fresh container with its
        ' default "Page 1" and tabName "Sales" ends up with one page called "Sales" rather than
        ' two pages.
        If page Is Nothing AndAlso container.TabPages.Count = 1 Then
            Dim defaultPage = container.TabPages(0)
            If Not dashboard.Items.Cast(Of DevExpress.DashboardCommon.DashboardItem)().Any(
                    Function(item) ReferenceEquals(item, defaultPage)) AndAlso
                    String.Equals(defaultPage.Name, "Page 1", StringComparison.OrdinalIgnoreCase) Then
                page = defaultPage
            End If
        End If

        If page Is Nothing Then
            page = container.CreateTabPage()
        End If

        page.Name = tabName
        ' The component name is set only when itemName differs from the container name, because
        ' itemName may have been what addressed the container above.
        Dim componentName = If(operation.itemName, "").Trim()
        If Not String.IsNullOrWhiteSpace(componentName) AndAlso
                Not String.Equals(componentName, containerItemName, StringComparison.OrdinalIgnoreCase) Then
            page.ComponentName = CreateUniqueDashboardComponentName(dashboard, componentName, page)
        End If

        dashboard.RebuildLayout()
    End Sub

    Private Shared Function ResolveVisualizeDesignerTabPageContainerName(
            operation As VisualizeDesignerOperation,
            knownTabContainers As ISet(Of String)) As String
        ' An empty result leaves the container lookup in the caller to fail.
        If operation Is Nothing Then
            Return ""
        End If

        Dim explicitContainer = (If(operation.containerItemName, "")).Trim()
        If Not String.IsNullOrWhiteSpace(explicitContainer) Then
            Return explicitContainer
        End If

        Dim addressedContainer = (If(operation.itemName, "")).Trim()
        If Not String.IsNullOrWhiteSpace(addressedContainer) AndAlso
                knownTabContainers IsNot Nothing AndAlso
                knownTabContainers.Contains(addressedContainer) Then
            Return addressedContainer
        End If

        Return ""
    End Function

    Private Shared Function ResolveVisualizeDesignerTabPageName(
            operation As VisualizeDesignerOperation,
            containerItemName As String) As String
        If operation Is Nothing Then
            Return ""
        End If

        ' The precedence is tabName, then title, then itemName. For example, itemName "Tabs1" with
        ' container "Tabs1" and no tabName or title yields "", which the caller rejects as a
        ' missing tabName.
        Dim explicitTab = (If(operation.tabName, "")).Trim()
        If Not String.IsNullOrWhiteSpace(explicitTab) Then
            Return explicitTab
        End If

        Dim title = (If(operation.title, "")).Trim()
        If Not String.IsNullOrWhiteSpace(title) Then
            Return title
        End If

        Dim addressedTab = (If(operation.itemName, "")).Trim()
        ' itemName is ignored when it equals the container name, since it was then used to address
        ' the container, not the tab.
        If Not String.IsNullOrWhiteSpace(addressedTab) AndAlso
                Not String.Equals(addressedTab, (If(containerItemName, "")).Trim(), StringComparison.OrdinalIgnoreCase) Then
            Return addressedTab
        End If

        Return ""
    End Function

    Private Sub ApplyVisualizeDesignerInlineTabPlacement(
            dashboard As DevExpress.DashboardCommon.Dashboard,
            operation As VisualizeDesignerOperation)
        ' Nothing happens unless a container or a tab is requested.
        Dim requestedContainer = (If(operation?.containerItemName, "")).Trim()
        Dim requestedTab = (If(operation?.tabName, "")).Trim()
        If String.IsNullOrWhiteSpace(requestedContainer) AndAlso String.IsNullOrWhiteSpace(requestedTab) Then
            Return
        End If

        ' Tab containers are narrowed by the container name, by owning a page with the requested
        ' tab name, or by both.
        Dim matches = dashboard.Items.Cast(Of DevExpress.DashboardCommon.DashboardItem)().
            OfType(Of DevExpress.DashboardCommon.TabContainerDashboardItem)()
        If Not String.IsNullOrWhiteSpace(requestedContainer) Then
            matches = matches.Where(Function(candidate) ItemMatchesRequestedField(candidate, requestedContainer))
        End If

        If Not String.IsNullOrWhiteSpace(requestedTab) Then
            matches = matches.Where(Function(candidate) DashboardTabPageMatchesName(dashboard, candidate, requestedTab))
        End If

        Dim containers = matches.ToList()
        ' Zero matches and several matches both fail, so an ambiguous tab name across containers
        ' is an error rather than a guess.
        If containers.Count <> 1 Then
            Throw New InvalidOperationException($"Direct tab placement for `{operation.itemName}` did not resolve exactly one native tab container.")
        End If

        ' The delegated operation carries the container's ComponentName, so the second lookup
        ' addresses the one container that was resolved here.
        ApplyVisualizeDesignerItemToTab(
            dashboard,
            New VisualizeDesignerOperation() With {
                .itemName = operation.itemName,
                .containerItemName = containers(0).ComponentName,
                .tabName = requestedTab,
                .tabIndex = operation.tabIndex,
                .createNewTab = operation.createNewTab
            })
    End Sub

    Private Sub ApplyVisualizeDesignerItemToTab(
            dashboard As DevExpress.DashboardCommon.Dashboard,
            operation As VisualizeDesignerOperation)
        ' The item and the container are both looked up before the nesting check, so either
        ' missing name throws first.
        Dim item = FindVisualizeDesignerDashboardItem(dashboard, operation.itemName)
        If item Is Nothing Then
            Throw New InvalidOperationException($"Dashboard item `{operation.itemName}` was not found.")
        End If

        Dim container = TryCast(FindVisualizeDesignerDashboardItem(dashboard, operation.containerItemName), DevExpress.DashboardCommon.TabContainerDashboardItem)
        If container Is Nothing Then
            Throw New InvalidOperationException($"Standard tab container `{operation.containerItemName}` was not found.")
        End If

        If TypeOf item Is DevExpress.DashboardCommon.TabContainerDashboardItem Then
            Throw New InvalidOperationException("A tab container cannot be placed inside another tab container.")
        End If

        Dim tabName = (If(operation.tabName, "")).Trim()
        Dim tabPage As DevExpress.DashboardCommon.DashboardTabPage = Nothing
        ' The target page is chosen in this order: create a new page, then match by tab name, then
        ' use tabIndex, otherwise default to the first page.
        If operation.createNewTab Then
            tabPage = container.CreateTabPage()
            ' CreateTabPage has already added the page, so Count includes it. With two existing
            ' pages, an unnamed new tab becomes "Page 3".
            tabPage.Name = If(String.IsNullOrWhiteSpace(tabName), $"Page {container.TabPages.Count}", tabName)
        ElseIf Not String.IsNullOrWhiteSpace(tabName) Then
            tabPage = container.TabPages.Cast(Of DevExpress.DashboardCommon.DashboardTabPage)().FirstOrDefault(
                Function(page)
                    Return String.Equals(page.Name, tabName, StringComparison.OrdinalIgnoreCase) OrElse
                        String.Equals(page.ComponentName, tabName, StringComparison.OrdinalIgnoreCase)
                End Function)
            ' When the name is not found and the container has a single page not listed in
            ' dashboard.Items, that page is adopted and renamed instead of throwing.
            If tabPage Is Nothing AndAlso
                    container.TabPages.Count = 1 AndAlso
                    Not dashboard.Items.Cast(Of DevExpress.DashboardCommon.DashboardItem)().Any(
                        Function(candidate) ReferenceEquals(candidate, container.TabPages(0))) Then
                tabPage = container.TabPages(0)
                tabPage.Name = tabName
            End If

            If tabPage Is Nothing Then
                Throw New InvalidOperationException($"Tab `{tabName}` was not found in `{operation.containerItemName}`.")
            End If
        ElseIf operation.tabIndex.HasValue Then
            ' An index equal to or beyond the page count throws. Index 0 on a one-page container
            ' is accepted.
            If operation.tabIndex.Value >= container.TabPages.Count Then
                Throw New InvalidOperationException($"Tab index {operation.tabIndex.Value} is outside the existing tab container.")
            End If
            tabPage = container.TabPages(operation.tabIndex.Value)
        Else
            ' A container with no pages gets a "Page 1" created so the item always has a target.
            If container.TabPages.Count = 0 Then
                tabPage = container.CreateTabPage()
                tabPage.Name = "Page 1"
            Else
                tabPage = container.TabPages(0)
            End If
        End If

        ' An item already on the target page is not re-added. The layout is still rebuilt so the
        ' call behaves the same as a real move.
        If ReferenceEquals(item.ParentContainer, tabPage) Then
            dashboard.RebuildLayout()
            Return
        End If

        tabPage.Add(item)
        dashboard.RebuildLayout()
    End Sub

    Private Sub ApplyVisualizeDesignerItemMove(
            dashboard As DevExpress.DashboardCommon.Dashboard,
            operation As VisualizeDesignerOperation)
        ' The layout is rebuilt before the nodes are looked up so the node tree reflects the
        ' current items.
        dashboard.RebuildLayout()
        Dim item = FindVisualizeDesignerDashboardItem(dashboard, operation.itemName)
        Dim relativeItem = FindVisualizeDesignerDashboardItem(dashboard, operation.relativeItemName)
        Dim node = FindVisualizeDesignerLayoutNode(dashboard, item)
        Dim relativeNode = FindVisualizeDesignerLayoutNode(dashboard, relativeItem)

        If node Is Nothing OrElse relativeNode Is Nothing Then
            Throw New InvalidOperationException("The requested dashboard layout nodes were not found.")
        End If

        ' A weight of zero or less falls back to 50.
        Dim weight = If(operation.weight > 0, operation.weight, 50.0)
        ' The position text is normalized and lower-cased, then mapped onto one of the four
        ' DevExpress move calls relative to the other node.
        Select Case NormalizeVisualizeDesignerLayoutPosition(operation.position).ToLowerInvariant()
            Case "above"
                node.MoveAbove(relativeNode, weight)
            Case "below"
                node.MoveBelow(relativeNode, weight)
            Case "left"
                node.MoveLeft(relativeNode, weight)
            Case "right"
                node.MoveRight(relativeNode, weight)
            Case Else
                Throw New InvalidOperationException($"Unsupported dashboard layout position `{operation.position}`.")
        End Select
    End Sub

    ''' <summary>
    ''' The supplied weights are rescaled to sum to 100. For example, A=1 and B=3 become 25 and 75.
    ''' All checks finish before any node weight is written, so a rejected request leaves the
    ''' existing weights untouched.
    ''' </summary>
    Private Shared Sub ApplyVisualizeDesignerLayoutWeights(
            dashboard As DevExpress.DashboardCommon.Dashboard,
            operation As VisualizeDesignerOperation)
        If dashboard Is Nothing OrElse operation Is Nothing Then
            Throw New InvalidOperationException("A dashboard and layout-weight operation are required.")
        End If

        dashboard.RebuildLayout()
        Dim requestedWeights = If(operation.layoutWeights, New List(Of VisualizeDesignerLayoutWeight)())
        ' Entries that are null or have a blank name are dropped before counting, so a list
        ' holding only such entries is rejected as empty.
        Dim weights = requestedWeights.Where(Function(value) value IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(value.itemName)).ToList()
        If weights.Count = 0 Then
            Throw New InvalidOperationException("set_layout_weights requires every direct sibling and a positive weight.")
        End If

        ' NaN and infinities are rejected explicitly, because the plain "<= 0" test lets NaN and
        ' positive infinity through.
        If weights.Any(Function(value) value.weight <= 0R OrElse Double.IsNaN(value.weight) OrElse Double.IsInfinity(value.weight)) Then
            Throw New InvalidOperationException("Every layout weight must be a finite positive number.")
        End If

        ' Duplicates are found by trimmed name, ignoring case, so "Grid" and " grid" count as the
        ' same sibling.
        Dim duplicate = weights.GroupBy(Function(value) value.itemName.Trim(), StringComparer.OrdinalIgnoreCase).
            FirstOrDefault(Function(group) group.Count() > 1)
        If duplicate IsNot Nothing Then
            Throw New InvalidOperationException($"Layout sibling `{duplicate.Key}` was supplied more than once.")
        End If

        Dim nodes = New List(Of DevExpress.DashboardCommon.DashboardLayoutNode)()
        ' Nodes are added in the same order as the weights, which the index-based assignment at
        ' the end relies on.
        For Each weight In weights
            Dim item = FindVisualizeDesignerDashboardItem(dashboard, weight.itemName)
            If item Is Nothing Then
                Throw New InvalidOperationException($"Dashboard layout item `{weight.itemName}` was not found.")
            End If

            Dim node = FindVisualizeDesignerLayoutNode(dashboard, item)
            If node Is Nothing Then
                Throw New InvalidOperationException($"Dashboard layout node `{weight.itemName}` was not found.")
            End If
            nodes.Add(node)
        Next

        Dim parent = nodes(0).Parent
        ' Every node must have the same parent by reference, and a root node with no parent is
        ' rejected.
        If parent Is Nothing OrElse nodes.Any(Function(node) node.Parent IsNot parent) Then
            Throw New InvalidOperationException("set_layout_weights requires direct siblings under one exact parent.")
        End If

        Dim allSiblings = parent.ChildNodes.Cast(Of DevExpress.DashboardCommon.DashboardLayoutNode)().ToList()
        ' The request must name every child of that parent. The error lists the exact sibling
        ' names so the request can be corrected.
        If allSiblings.Count <> nodes.Count OrElse allSiblings.Any(Function(node) Not nodes.Contains(node)) Then
            Throw New InvalidOperationException($"set_layout_weights requires a complete sibling set. Exact direct siblings: {String.Join(", ", allSiblings.Select(Function(node) node.ItemName))}.")
        End If

        Dim totalWeight = weights.Sum(Function(value) value.weight)
        For index As Integer = 0 To weights.Count - 1
            ' For example, with a total of 4, a weight of 1 becomes 1 * 100 / 4 = 25.
            nodes(index).Weight = weights(index).weight * 100R / totalWeight
        Next
    End Sub

    ''' <summary>
    ''' Returns the dimension behind a dimension column or the measure behind a measure column. Any
    ''' other column type, or Nothing, yields Nothing.
    ''' </summary>
    Private Shared Function GetVisualizeDesignerGridColumnDataItem(column As DevExpress.DashboardCommon.GridColumnBase) As DevExpress.DashboardCommon.DataItem
        Dim dimensionColumn = TryCast(column, DevExpress.DashboardCommon.GridDimensionColumn)
        If dimensionColumn IsNot Nothing Then
            Return dimensionColumn.Dimension
        End If

        Dim measureColumn = TryCast(column, DevExpress.DashboardCommon.GridMeasureColumn)
        If measureColumn IsNot Nothing Then
            Return measureColumn.Measure
        End If

        Return Nothing
    End Function

End Class
