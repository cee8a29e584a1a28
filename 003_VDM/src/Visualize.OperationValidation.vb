' Checks an ordered plan of dashboard designer operations against a live DevExpress dashboard and
' returns one readable issue string per problem, where an empty list means the plan passed. It
' first records the names of the dashboard's items, tab containers, tab pages and data source
' fields, then walks the steps in order, checking required fields and references while updating
' those name sets, so a step may refer to an object that an earlier step creates and not to one an
' earlier step removes. If no issue was found and no step runs a native command, it replays the
' whole plan on a detached copy of the dashboard. Option Compare Text makes `=` and Select Case
' string comparisons case-insensitive.
Option Compare Text

Imports DevExpress.DashboardCommon
Imports DevExpress.XtraBars

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Static checks run first and the detached replay runs last, so a replay failure is reported
    ''' only for a plan that already passed every static check. Operations may be Nothing, and so
    ''' may any entry in it.
    ''' </summary>
    Private Function ValidateVisualizeDesignerOperations(
    ByVal dashboard As DevExpress.DashboardCommon.Dashboard,
    ByVal operations As IEnumerable(Of VisualizeDesignerOperation)) As List(Of String)
        ' True when no step's trimmed operation equals execute_native_command, ignoring case. A
        ' null list counts as empty and a null entry counts as a blank name. The live data item
        ' and filter checks below run only when this is False, because in that case the detached
        ' replay at the end is skipped and cannot catch those failures.
        Dim canSimulateOnDetachedDashboard = Not (If(operations, Enumerable.Empty(Of VisualizeDesignerOperation)())).Any(Function(value) String.Equals((If(value?.operation, "")).Trim(), "execute_native_command", StringComparison.OrdinalIgnoreCase))
        Dim issues As New List(Of String)
        ' Holds the field names and types of each data source. add_calculated_field writes into
        ' these schemas, so a later binding step in the same plan can use a field that an earlier
        ' step declared.
        Dim dataSourceSchemas = CaptureVisualizeDesignerDataSourceSchemas(dashboard)
        ' All three sets compare names without regard to case, so "SalesChart" and "saleschart"
        ' refer to the same object.
        Dim knownItems As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim knownTabContainers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Maps a tab container name to its tab page names. A container's ComponentName and Name
        ' keys point to the same HashSet instance, so a page added through either alias is visible
        ' through both.
        Dim knownTabPages As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        ' Both the ComponentName and the Name of each existing object are registered. A step may
        ' therefore refer to an item by either one, and blank names are skipped.
        For Each item In EnumerateVisualizeDesignerDashboardObjects(dashboard)
            If Not String.IsNullOrWhiteSpace(item.ComponentName) Then
                knownItems.Add(item.ComponentName)
            End If
            If Not String.IsNullOrWhiteSpace(item.Name) Then
                knownItems.Add(item.Name)
            End If
            If TypeOf item Is TabContainerDashboardItem Then
                ' Gathers the Name and ComponentName of every page in the container into one
                ' case-insensitive set. Blank values are skipped.
                Dim tabNames = New HashSet(Of String)(CType(item, TabContainerDashboardItem).TabPages.Cast(Of DashboardTabPage).SelectMany(Function(page) {page.Name, page.ComponentName}).Where(Function(value) Not String.IsNullOrWhiteSpace(value)), StringComparer.OrdinalIgnoreCase)
                If Not String.IsNullOrWhiteSpace(item.ComponentName) Then
                    knownTabContainers.Add(item.ComponentName)
                End If
                If Not String.IsNullOrWhiteSpace(item.Name) Then
                    knownTabContainers.Add(item.Name)
                End If
                If Not String.IsNullOrWhiteSpace(item.ComponentName) Then
                    knownTabPages(item.ComponentName) = tabNames
                End If
                If Not String.IsNullOrWhiteSpace(item.Name) Then
                    knownTabPages(item.Name) = tabNames
                End If
            End If
        Next

        ' The step number is 1-based and also counts null entries, so the number in each message
        ' matches the step's position in the submitted list.
        Dim stepNumber As Integer = 0
        For Each operation In If(operations, Enumerable.Empty(Of VisualizeDesignerOperation)())
            stepNumber += 1
            ' A null step produces an issue and is skipped. That issue also blocks the detached
            ' replay, so the replay loop never receives a null operation.
            If operation Is Nothing Then
                issues.Add($"Dashboard step {stepNumber} is empty.")
                Continue For
            End If

            ' Trimmed and lowercased, with Nothing becoming "". A missing operation name therefore
            ' reaches Case Else and is reported as unsupported.
            Dim normalized = If(operation.operation, "").Trim().ToLowerInvariant()
            ' masterFilterMode is checked on every step, whatever its operation, before the
            ' operation-specific rules apply.
            ValidateOptionalEnum(Of DevExpress.DashboardCommon.DashboardItemMasterFilterMode)(stepNumber, "masterFilterMode", operation.masterFilterMode, issues)

            Select Case normalized
                ' Forgets every item, container and page name, so later steps that refer to
                ' objects from before the clear are reported as unknown. Data source schemas,
                ' including fields declared earlier, stay as they are.
                Case "clear_dashboard"
                    knownItems.Clear()
                    knownTabContainers.Clear()
                    knownTabPages.Clear()
                Case "set_dashboard_title"
                    If String.IsNullOrWhiteSpace(operation.title) Then
                        issues.Add($"Dashboard step {stepNumber} needs a title.")
                    End If
                ' Each missing requirement adds its own issue, so one bad step can produce several
                ' messages.
                Case "add_calculated_field"
                    Dim schema As VisualizeDesignerDataSourceSchema = Nothing
                    If String.IsNullOrWhiteSpace(operation.dataSourceName) OrElse Not dataSourceSchemas.TryGetValue(operation.dataSourceName.Trim(), schema) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown data source `{If(operation.dataSourceName, "")}`.")
                    End If
                    If String.IsNullOrWhiteSpace(operation.calculatedFieldName) Then
                        issues.Add($"Dashboard step {stepNumber} needs calculatedFieldName.")
                    End If
                    If String.IsNullOrWhiteSpace(operation.calculatedFieldExpression) Then
                        issues.Add($"Dashboard step {stepNumber} needs calculatedFieldExpression.")
                    End If
                    Dim calculatedFieldType As DevExpress.DashboardCommon.CalculatedFieldType
                    ' A null calculatedFieldType defaults to "Decimal". Enum.TryParse ignores case
                    ' here, so "decimal" is accepted, while an empty string fails to parse and is
                    ' reported.
                    If Not [Enum].TryParse(If(operation.calculatedFieldType, "Decimal"), True, calculatedFieldType) Then
                        issues.Add($"Dashboard step {stepNumber} has unsupported calculatedFieldType `{If(operation.calculatedFieldType, "")}`.")
                    End If
                    ' Registers the new field under its trimmed name with the type the helper maps
                    ' it to. A later step that applies Sum or Average to this field is then
                    ' checked against that type, not rejected as unknown.
                    If schema IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(operation.calculatedFieldName) Then
                        schema.Fields(operation.calculatedFieldName.Trim()) = ResolveVisualizeDesignerCalculatedFieldType(calculatedFieldType)
                    End If
                Case "remove_item"
                    ' The name must be known at this point in the plan. An item removed by an
                    ' earlier step, or one never created, is reported here.
                    If String.IsNullOrWhiteSpace(operation.itemName) OrElse Not knownItems.Contains(operation.itemName.Trim()) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown item `{If(operation.itemName, "")}`.")
                    Else
                        knownItems.Remove(operation.itemName.Trim())
                        knownTabContainers.Remove(operation.itemName.Trim())
                        ' Looks up the removed object on the live dashboard so that its other
                        ' alias (ComponentName or Name) is dropped too. Objects created only by
                        ' earlier steps are not found there, so for them only the given name and
                        ' whatever the sets already held remain as they are.
                        Dim removedItem = EnumerateVisualizeDesignerDashboardObjects(dashboard).FirstOrDefault(Function(item) ItemMatchesRequestedField(item, operation.itemName))
                        If removedItem IsNot Nothing Then
                            For Each aliasName In {removedItem.ComponentName, removedItem.Name}
                                If Not String.IsNullOrWhiteSpace(aliasName) Then
                                    knownItems.Remove(aliasName)
                                    knownTabContainers.Remove(aliasName)
                                End If
                            Next
                        End If
                    End If
                Case "set_item_caption"
                    ' The item check and the caption check are independent, so a step with an
                    ' unknown item and no title gets two issues.
                    If String.IsNullOrWhiteSpace(operation.itemName) OrElse Not knownItems.Contains(operation.itemName.Trim()) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown item `{If(operation.itemName, "")}`.")
                    End If
                    If String.IsNullOrWhiteSpace(operation.title) Then
                        issues.Add($"Dashboard step {stepNumber} needs a caption title.")
                    End If
                Case "execute_native_command"
                    ' The command name must match a command on the live designer's command
                    ' surface. knownCommand stays Nothing when the name is blank or unresolved,
                    ' which keeps the gallery check below from running on a failed lookup.
                    Dim commandName = (If(operation.nativeCommandName, "")).Trim()
                    Dim knownCommand As BarItem = Nothing
                    If String.IsNullOrWhiteSpace(commandName) Then
                        issues.Add($"Dashboard step {stepNumber} needs an exact nativeCommandName from the live Visualize Designer command surface.")
                    ElseIf Not TryResolveNativeVisualizeDesignerCommand(commandName, knownCommand) Then
                        issues.Add($"Dashboard step {stepNumber} references unknown native Visualize Designer command `{commandName}`.")
                    End If

                    ' A gallery command also needs a value that resolves to one of its gallery
                    ' entries. When the value is unknown, the message lists the keys of the
                    ' available options so the plan can be corrected.
                    If TypeOf knownCommand Is DevExpress.XtraBars.RibbonGalleryBarItem Then
                        Dim galleryValue = (If(operation.nativeCommandValue, "")).Trim()
                        Dim galleryItem As Object = Nothing
                        If String.IsNullOrWhiteSpace(galleryValue) Then
                            issues.Add($"Dashboard step {stepNumber} must provide nativeCommandValue for native gallery command `{commandName}`.")
                        ElseIf Not TryResolveNativeVisualizeDesignerGalleryItem(knownCommand, galleryValue, galleryItem) Then
                            Dim choices = GetNativeVisualizeDesignerGalleryOptions(knownCommand).Select(Function(choice) choice.Key).ToList()
                            issues.Add($"Dashboard step {stepNumber} has unknown native gallery value `{galleryValue}` for `{commandName}`. Available values: {String.Join(", ", choices)}.")
                        End If
                    End If

                    ' The target item is optional, but when it is given it must already be known
                    ' at this step.
                    Dim targetItemName = (If(operation.targetItemName, "")).Trim()
                    If Not String.IsNullOrWhiteSpace(targetItemName) AndAlso Not knownItems.Contains(targetItemName) Then
                        issues.Add($"Dashboard step {stepNumber} references unknown native target `{targetItemName}`.")
                    End If

                    Dim nativeCheckState = (If(operation.nativeCheckState, "")).Trim()
                    ' The check state is optional. When given, it must be toggle, checked or
                    ' unchecked, in any case.
                    If Not String.IsNullOrWhiteSpace(nativeCheckState) AndAlso Not {"toggle", "checked", "unchecked"}.Contains(nativeCheckState, StringComparer.OrdinalIgnoreCase) Then
                        issues.Add($"Dashboard step {stepNumber} has unsupported nativeCheckState `{nativeCheckState}`.")
                    End If

                    Dim newItemName = (If(operation.newItemName, "")).Trim()
                    ' Any command whose name starts with "Insert" must name the object it creates,
                    ' because later steps can refer to that object only through newItemName.
                    If Not String.IsNullOrWhiteSpace(commandName) AndAlso commandName.StartsWith("Insert", StringComparison.OrdinalIgnoreCase) AndAlso String.IsNullOrWhiteSpace(newItemName) Then
                        issues.Add($"Dashboard step {stepNumber} must provide newItemName for native Insert command `{commandName}` so later steps can target the created object.")
                    End If
                    If Not String.IsNullOrWhiteSpace(newItemName) Then
                        ' The name is checked both as written and in its normalized component-name
                        ' form, and both forms are registered. A later step can then use either
                        ' form, and a clash on either form counts as a duplicate.
                        Dim normalizedNewName = NormalizeDashboardComponentName(newItemName)
                        If knownItems.Contains(newItemName) OrElse knownItems.Contains(normalizedNewName) Then
                            issues.Add($"Dashboard step {stepNumber} duplicates existing native object `{newItemName}`.")
                        Else
                            knownItems.Add(newItemName)
                            knownItems.Add(normalizedNewName)
                            ' Only this exact command name registers the new object as a tab
                            ' container, which later place_item_in_tab and add_tab_page steps
                            ' require. No page set is created for it here.
                            If String.Equals(commandName, "InsertTabContainerBarItem1", StringComparison.OrdinalIgnoreCase) Then
                                knownTabContainers.Add(newItemName)
                                knownTabContainers.Add(normalizedNewName)
                            End If
                        End If
                    End If
                Case "bind_native_item"
                    ' Binding requires a known item, a known data source and at least one
                    ' data-role field, and every bound field must exist in that source's schema.
                    Dim boundItemName = (If(operation.itemName, "")).Trim()
                    If String.IsNullOrWhiteSpace(boundItemName) OrElse Not knownItems.Contains(boundItemName) Then
                        issues.Add($"Dashboard step {stepNumber} references unknown native item `{If(operation.itemName, "")}`.")
                    End If
                    Dim boundSchema As VisualizeDesignerDataSourceSchema = Nothing
                    If String.IsNullOrWhiteSpace(operation.dataSourceName) OrElse Not dataSourceSchemas.TryGetValue(operation.dataSourceName.Trim(), boundSchema) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown data source `{If(operation.dataSourceName, "")}`.")
                    Else
                        ' Unknown fields are reported here and then skipped by the numeric check
                        ' below, because TryGetValue fails for them.
                        Dim boundFieldNames = EnumerateVisualizeDesignerBindingFields(operation).ToList()
                        If boundFieldNames.Count = 0 Then
                            issues.Add($"Dashboard step {stepNumber} does not provide any native data-role fields.")
                        End If
                        For Each fieldName In boundFieldNames
                            If Not boundSchema.Fields.ContainsKey(fieldName) Then
                                issues.Add($"Dashboard step {stepNumber} references unknown field `{fieldName}` in `{boundSchema.Name}`.")
                            End If
                        Next
                        Dim nativeSummaryType As DevExpress.DashboardCommon.SummaryType
                        ' A null summary type defaults to "Sum". Only Sum and Average require
                        ' numeric measure fields, so Count or Min on a text field passes.
                        If Not [Enum].TryParse(If(operation.summaryType, "Sum"), True, nativeSummaryType) Then
                            issues.Add($"Dashboard step {stepNumber} has unsupported summary type `{If(operation.summaryType, "")}`.")
                        ElseIf nativeSummaryType = DevExpress.DashboardCommon.SummaryType.Sum OrElse nativeSummaryType = DevExpress.DashboardCommon.SummaryType.Average Then
                            For Each fieldName In EnumerateVisualizeDesignerMeasureBindingFields(operation)
                                Dim nativeFieldType As Type = Nothing
                                If boundSchema.Fields.TryGetValue(fieldName, nativeFieldType) AndAlso Not IsNumericFieldType(nativeFieldType) Then
                                    issues.Add($"Dashboard step {stepNumber} cannot use {nativeSummaryType} for nonnumeric native measure field `{fieldName}`.")
                                End If
                            Next
                        End If
                    End If
                    ' Inline tab placement is checked even when earlier checks in this step
                    ' failed, so every problem is reported at once.
                    ValidateVisualizeDesignerInlineTabPlacement(stepNumber, operation, knownTabContainers, knownTabPages, issues)
                Case "add_group"
                    ' A new group's member items must already be known. For example, a group
                    ' listing a chart that is created only in a later step is reported as unknown.
                    ValidateNewItemIdentity(stepNumber, operation, knownItems, issues)
                    For Each itemName In NormalizeFieldList(operation.itemNames)
                        If Not knownItems.Contains(itemName) Then
                            issues.Add($"Dashboard step {stepNumber} references an unknown group item `{itemName}`.")
                        End If
                    Next
                Case "add_tab_container"
                    ValidateNewItemIdentity(stepNumber, operation, knownItems, issues)
                    ' The container is registered under its trimmed name and its normalized name.
                    ' Both page-set keys share one HashSet, as they do for existing containers.
                    If Not String.IsNullOrWhiteSpace(operation.itemName) Then
                        Dim tabNames = New HashSet(Of String)(ResolveVisualizeDesignerTabPageNames(operation), StringComparer.OrdinalIgnoreCase)
                        knownTabContainers.Add(operation.itemName.Trim())
                        knownTabContainers.Add(NormalizeDashboardComponentName(operation.itemName))
                        knownTabPages(operation.itemName.Trim()) = tabNames
                        knownTabPages(NormalizeDashboardComponentName(operation.itemName)) = tabNames
                    End If
                    Dim itemNames = NormalizeFieldList(operation.itemNames)
                    Dim tabNames2 = NormalizeFieldList(operation.tabNames)
                    ' tabNames is optional. When both lists are given they must be the same
                    ' length: three items with two tab names is an issue, and three items with no
                    ' tab names is not.
                    If itemNames.Count > 0 AndAlso tabNames2.Count > 0 AndAlso tabNames2.Count <> itemNames.Count Then
                        issues.Add($"Dashboard step {stepNumber} must provide one tab name per item, or omit tabNames.")
                    End If
                    For Each itemName In itemNames
                        If Not knownItems.Contains(itemName) Then
                            issues.Add($"Dashboard step {stepNumber} references an unknown item `{itemName}`.")
                        End If
                    Next
                Case "add_tab_page"
                    ' The helper may work out the container from knownTabContainers when the step
                    ' does not name one. An empty or unregistered result is reported.
                    Dim containerItemName = ResolveVisualizeDesignerTabPageContainerName(operation, knownTabContainers)
                    If String.IsNullOrWhiteSpace(containerItemName) OrElse Not knownTabContainers.Contains(containerItemName) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown standard tab container `{containerItemName}`. Set containerItemName to the existing native Tab Container.")
                    End If
                    ' The page name is resolved with the container name available to the helper.
                    ' When a name is found, it is registered as an item so later steps can target
                    ' the page.
                    Dim tabName = ResolveVisualizeDesignerTabPageName(operation, containerItemName)
                    If String.IsNullOrWhiteSpace(tabName) Then
                        issues.Add($"Dashboard step {stepNumber} needs a tabName for the new native page.")
                    Else
                        knownItems.Add(tabName)
                        knownItems.Add(NormalizeDashboardComponentName(tabName))
                        Dim knownPages As HashSet(Of String) = Nothing
                        ' The page is added to the container's set only when that container has a
                        ' page entry. Existing containers and those from add_tab_container have
                        ' one.
                        If knownTabPages.TryGetValue(containerItemName, knownPages) Then
                            knownPages.Add(tabName)
                            knownPages.Add(NormalizeDashboardComponentName(tabName))
                        End If
                    End If
                Case "place_item_in_tab"
                    ' Both names are trimmed before lookup, so surrounding spaces do not make a
                    ' known name fail.
                    Dim placedItemName = (If(operation.itemName, "")).Trim()
                    Dim containerItemName = (If(operation.containerItemName, "")).Trim()
                    If String.IsNullOrWhiteSpace(placedItemName) OrElse Not knownItems.Contains(placedItemName) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown item `{If(operation.itemName, "")}`.")
                    End If
                    If String.IsNullOrWhiteSpace(containerItemName) OrElse Not knownTabContainers.Contains(containerItemName) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown standard tab container `{If(operation.containerItemName, "")}`.")
                    End If
                    ' Containers cannot be nested. An item registered as a tab container is
                    ' rejected as the object being placed.
                    If knownTabContainers.Contains(placedItemName) Then
                        issues.Add($"Dashboard step {stepNumber} cannot place a tab container inside another tab container.")
                    End If
                    ' tabIndex is optional. When given it must be zero or more, so 0, the first
                    ' tab, is valid.
                    If operation.tabIndex.HasValue Then
                        If operation.tabIndex.Value < 0 Then
                            issues.Add($"Dashboard step {stepNumber} has invalid tabIndex `{operation.tabIndex.Value}`.")
                        End If
                    End If
                    ValidateVisualizeDesignerInlineTabPlacement(stepNumber, operation, knownTabContainers, knownTabPages, issues)
                Case "move_item"
                    ' Both the moved item and the reference item must be known, and they must
                    ' differ. The comparison trims and ignores case, so "Chart1" and " chart1 "
                    ' count as the same item.
                    If String.IsNullOrWhiteSpace(operation.itemName) OrElse Not knownItems.Contains(operation.itemName.Trim()) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown item `{If(operation.itemName, "")}`.")
                    End If
                    If String.IsNullOrWhiteSpace(operation.relativeItemName) OrElse Not knownItems.Contains(operation.relativeItemName.Trim()) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown relative item `{If(operation.relativeItemName, "")}`.")
                    End If
                    If String.Equals((If(operation.itemName, "")).Trim(), (If(operation.relativeItemName, "")).Trim(), StringComparison.OrdinalIgnoreCase) Then
                        issues.Add($"Dashboard step {stepNumber} cannot move an item relative to itself.")
                    End If
                    ' The position is valid only when the normalizing helper returns a non-blank
                    ' value. A null or unrecognized position is reported.
                    If String.IsNullOrWhiteSpace(NormalizeVisualizeDesignerLayoutPosition(operation.position)) Then
                        issues.Add($"Dashboard step {stepNumber} has unsupported layout position `{If(operation.position, "")}`.")
                    End If
                Case "set_layout_weights"
                    ' The list must be non-empty, and every entry must be non-null, named and have
                    ' a weight above zero. Weights 2 and 1 pass, while 2 and 0 or 2 and -1 produce
                    ' one issue.
                    If operation.layoutWeights Is Nothing OrElse operation.layoutWeights.Count = 0 Then
                        issues.Add($"Dashboard step {stepNumber} needs positive weights for every direct sibling.")
                    ElseIf operation.layoutWeights.Any(Function(value) value Is Nothing OrElse String.IsNullOrWhiteSpace(value.itemName) OrElse value.weight <= 0R) Then
                        issues.Add($"Dashboard step {stepNumber} contains an invalid layout sibling or nonpositive weight.")
                    End If
                Case "configure_grid_columns"
                    ' When the item exists on the live dashboard, it must be a grid. When it is
                    ' not found there, the step is accepted only if an earlier step made the name
                    ' known, since the kind of such an item cannot be checked at this point.
                    Dim gridItem = FindVisualizeDesignerDashboardItem(dashboard, operation.itemName)
                    If gridItem IsNot Nothing AndAlso Not TypeOf gridItem Is DevExpress.DashboardCommon.GridDashboardItem Then
                        issues.Add($"Dashboard step {stepNumber} requires a grid item, but `{operation.itemName}` is {gridItem.GetType().Name}.")
                    ElseIf gridItem Is Nothing AndAlso Not knownItems.Contains((If(operation.itemName, "")).Trim()) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown grid item `{If(operation.itemName, "")}`.")
                    End If
                Case "set_card_layout_template"
                    ' A live item with this name must be a card. The name itself is not required
                    ' to be known here.
                    Dim cardItem = FindVisualizeDesignerDashboardItem(dashboard, operation.itemName)
                    If cardItem IsNot Nothing AndAlso Not TypeOf cardItem Is DevExpress.DashboardCommon.CardDashboardItem Then
                        issues.Add($"Dashboard step {stepNumber} requires a card item, but `{operation.itemName}` is {cardItem.GetType().Name}.")
                    End If
                    ' The template is trimmed and lowercased, then compared against the four
                    ' supported names. A null template becomes "" and is rejected, so the field is
                    ' effectively required.
                    If Not {"stretched", "compact", "centered", "lightweight"}.Contains((If(operation.cardLayoutTemplate, "")).Trim().ToLowerInvariant()) Then
                        issues.Add($"Dashboard step {stepNumber} has unsupported cardLayoutTemplate `{operation.cardLayoutTemplate}`.")
                    End If
                Case "add_chart_series"
                    ' A live item must be a chart. The series needs a measure field, its optional
                    ' enum values must parse, and paneIndex must not be negative.
                    Dim chartItem = FindVisualizeDesignerDashboardItem(dashboard, operation.itemName)
                    If chartItem IsNot Nothing AndAlso Not TypeOf chartItem Is DevExpress.DashboardCommon.ChartDashboardItem Then
                        issues.Add($"Dashboard step {stepNumber} requires a chart item, but `{operation.itemName}` is {chartItem.GetType().Name}.")
                    End If
                    If String.IsNullOrWhiteSpace(operation.seriesMeasureField) Then
                        issues.Add($"Dashboard step {stepNumber} needs seriesMeasureField.")
                    End If
                    ValidateOptionalEnum(Of DevExpress.DashboardCommon.SummaryType)(stepNumber, "seriesSummaryType", operation.seriesSummaryType, issues)
                    ValidateOptionalEnum(Of DevExpress.DashboardCommon.SimpleSeriesType)(stepNumber, "seriesType", operation.seriesType, issues)
                    If operation.paneIndex.HasValue Then
                        If operation.paneIndex.Value < 0 Then
                            issues.Add($"Dashboard step {stepNumber} has invalid paneIndex `{operation.paneIndex.Value}`.")
                        End If
                    End If
                Case "configure_chart_axes"
                    ' Only the item's kind and the optional pane index are checked here. The axis
                    ' settings themselves are left to the replay.
                    Dim chartItem = FindVisualizeDesignerDashboardItem(dashboard, operation.itemName)
                    If chartItem IsNot Nothing AndAlso Not TypeOf chartItem Is DevExpress.DashboardCommon.ChartDashboardItem Then
                        issues.Add($"Dashboard step {stepNumber} requires a chart item, but `{operation.itemName}` is {chartItem.GetType().Name}.")
                    End If
                    If operation.paneIndex.HasValue Then
                        If operation.paneIndex.Value < 0 Then
                            issues.Add($"Dashboard step {stepNumber} has invalid paneIndex `{operation.paneIndex.Value}`.")
                        End If
                    End If
                Case "set_pie_labels"
                    ' The kind check runs only after the name is confirmed known, which avoids
                    ' reporting an unknown item twice.
                    If String.IsNullOrWhiteSpace(operation.itemName) OrElse Not knownItems.Contains(operation.itemName.Trim()) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown item `{If(operation.itemName, "")}`.")
                    Else
                        Dim pieItem = FindVisualizeDesignerDashboardItem(dashboard, operation.itemName)
                        If pieItem IsNot Nothing AndAlso Not TypeOf pieItem Is DevExpress.DashboardCommon.PieDashboardItem Then
                            issues.Add($"Dashboard step {stepNumber} requires a pie item, but `{operation.itemName}` is {pieItem.GetType().Name}.")
                        End If
                    End If
                    ' Label and tooltip content values pass through the pie value-type normalizer
                    ' before the enum check, so the spellings that helper accepts are validated by
                    ' their mapped value.
                    ValidateOptionalEnum(Of DevExpress.DashboardCommon.PieValueType)(stepNumber, "labelContentType", NormalizeVisualizeDesignerPieValueType(operation.labelContentType), issues)
                    ValidateOptionalEnum(Of DevExpress.DashboardCommon.PieValueType)(stepNumber, "tooltipContentType", NormalizeVisualizeDesignerPieValueType(operation.tooltipContentType), issues)
                    ValidateOptionalEnum(Of DevExpress.DashboardCommon.PointLabelPosition)(stepNumber, "labelPosition", operation.labelPosition, issues)
                    ValidateOptionalEnum(Of DevExpress.DashboardCommon.DataItemNumericFormatType)(stepNumber, "numericFormatType", operation.numericFormatType, issues)
                    ValidateOptionalEnum(Of DevExpress.DashboardCommon.DataItemNumericUnit)(stepNumber, "numericUnit", operation.numericUnit, issues)
                    ' precision is optional, and 0 is valid.
                    If operation.precision.HasValue AndAlso operation.precision.Value < 0 Then
                        issues.Add($"Dashboard step {stepNumber} has invalid precision `{operation.precision.Value}`.")
                    End If
                Case "configure_data_item"
                    Dim dataItemOwner = (If(operation.itemName, "")).Trim()
                    If String.IsNullOrWhiteSpace(dataItemOwner) OrElse Not knownItems.Contains(dataItemOwner) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown item `{If(operation.itemName, "")}`.")
                    End If
                    ' dataItemId falls back to dataItemFieldName when it is blank, so a step may
                    ' name the data item by either property.
                    Dim dataItemId = If(String.IsNullOrWhiteSpace(operation.dataItemId), operation.dataItemFieldName, operation.dataItemId)
                    If String.IsNullOrWhiteSpace(dataItemId) Then
                        issues.Add($"Dashboard step {stepNumber} needs an exact dataItemId.")
                    End If
                    ValidateOptionalEnum(Of DevExpress.DashboardCommon.SummaryType)(stepNumber, "dataItemSummaryType", operation.dataItemSummaryType, issues)
                    ValidateOptionalEnum(Of DevExpress.DashboardCommon.DateTimeGroupInterval)(stepNumber, "dateTimeGroupInterval", operation.dateTimeGroupInterval, issues)
                    ValidateOptionalEnum(Of DevExpress.DashboardCommon.DataItemNumericFormatType)(stepNumber, "numericFormatType", operation.numericFormatType, issues)
                    ValidateOptionalEnum(Of DevExpress.DashboardCommon.DataItemNumericUnit)(stepNumber, "numericUnit", operation.numericUnit, issues)
                    If operation.precision.HasValue AndAlso operation.precision.Value < 0 Then
                        issues.Add($"Dashboard step {stepNumber} has invalid precision `{operation.precision.Value}`.")
                    End If
                    ' TryCast yields Nothing for items that are not data-bound and for unknown
                    ' names, and the live lookup is then skipped.
                    Dim dataOwner = TryCast(FindVisualizeDesignerDashboardItem(dashboard, dataItemOwner), DevExpress.DashboardCommon.DataDashboardItem)
                    If dataOwner IsNot Nothing AndAlso Not canSimulateOnDetachedDashboard Then
                        ' The lookup may throw when the identifier matches in more than one way.
                        ' That exception is reported as an ambiguous data item, so it does not end
                        ' validation.
                        Try
                            If FindVisualizeDesignerDataItem(dataOwner, dataItemId) Is Nothing Then
                                issues.Add($"Dashboard step {stepNumber}: {BuildVisualizeDesignerMissingDataItemMessage(dataOwner, dataItemId)}")
                            End If
                        Catch ex As Exception
                            issues.Add($"Dashboard step {stepNumber} has an ambiguous data item: {ex.Message}")
                        End Try
                    End If
                    ' Top N is checked only when topNCount has a value of zero or more. With a
                    ' count of 0 only the mode is checked, with a count of 5 a measure id or
                    ' measure field is also required, and with -1 nothing is checked.
                    If operation.topNCount.HasValue AndAlso operation.topNCount.Value >= 0 Then
                        ValidateOptionalEnum(Of DevExpress.DashboardCommon.DimensionTopNMode)(stepNumber, "topNMode", operation.topNMode, issues)
                        If operation.topNCount.Value > 0 AndAlso String.IsNullOrWhiteSpace(operation.topNMeasureId) AndAlso String.IsNullOrWhiteSpace(operation.topNMeasureField) Then
                            issues.Add($"Dashboard step {stepNumber} needs topNMeasureId when configuring Top N on an existing item.")
                        End If
                    End If
                Case "set_properties"
                    Dim propertyOwner = (If(operation.itemName, "")).Trim()
                    ' A blank target or the word "dashboard" addresses the dashboard itself. Any
                    ' other target must be a known item.
                    If Not String.IsNullOrWhiteSpace(propertyOwner) AndAlso Not String.Equals(propertyOwner, "dashboard", StringComparison.OrdinalIgnoreCase) AndAlso Not knownItems.Contains(propertyOwner) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown property target `{propertyOwner}`.")
                    End If
                    ' At least one mutation is required, and each must carry a propertyPath.
                    ' Values are not checked here.
                    If operation.properties Is Nothing OrElse operation.properties.Count = 0 Then
                        issues.Add($"Dashboard step {stepNumber} needs at least one propertyPath/value pair.")
                    Else
                        For Each mutation In operation.properties
                            If mutation Is Nothing OrElse String.IsNullOrWhiteSpace(mutation.propertyPath) Then
                                issues.Add($"Dashboard step {stepNumber} contains a property mutation without propertyPath.")
                            End If
                        Next
                    End If
                Case "set_item_filter"
                    Dim filteredItemName = (If(operation.itemName, "")).Trim()
                    If String.IsNullOrWhiteSpace(filteredItemName) OrElse Not knownItems.Contains(filteredItemName) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown item `{If(operation.itemName, "")}`.")
                    Else
                        ' A live item must be data-bound. Objects created by earlier steps are
                        ' found only by name, so their kind is not checked.
                        Dim filteredItem = FindVisualizeDesignerDashboardItem(dashboard, filteredItemName)
                        If filteredItem IsNot Nothing AndAlso Not TypeOf filteredItem Is DevExpress.DashboardCommon.DataDashboardItem Then
                            issues.Add($"Dashboard step {stepNumber} requires a data-bound dashboard item, but `{filteredItemName}` is {filteredItem.GetType().Name}.")
                        ElseIf TypeOf filteredItem Is DevExpress.DashboardCommon.DataDashboardItem AndAlso Not canSimulateOnDetachedDashboard Then
                            Try
                                NormalizeVisualizeDesignerItemFilter(CType(filteredItem, DevExpress.DashboardCommon.DataDashboardItem), operation)
                            Catch ex As Exception
                                issues.Add($"Dashboard step {stepNumber} has an invalid contextual filter: {ex.Message}")
                            End Try
                        End If
                    End If
                Case "add_image"
                    ValidateNewItemIdentity(stepNumber, operation, knownItems, issues)
                    ' Add operations do not place items next to siblings. A relativeItemName or
                    ' position on the step is rejected, and the message points to a following
                    ' move_item step.
                    If Not String.IsNullOrWhiteSpace((If(operation.relativeItemName, "")).Trim()) OrElse Not String.IsNullOrWhiteSpace((If(operation.position, "")).Trim()) Then
                        issues.Add($"Dashboard step {stepNumber} includes sibling layout fields that add operations do not apply. Add the image, then use move_item for sibling layout.")
                    End If
                    ValidateVisualizeDesignerInlineTabPlacement(stepNumber, operation, knownTabContainers, knownTabPages, issues)
                Case "add_choropleth_map"
                    ValidateNewItemIdentity(stepNumber, operation, knownItems, issues)
                    If Not String.IsNullOrWhiteSpace((If(operation.relativeItemName, "")).Trim()) OrElse Not String.IsNullOrWhiteSpace((If(operation.position, "")).Trim()) Then
                        issues.Add($"Dashboard step {stepNumber} includes sibling layout fields that add operations do not apply. Add the map, then use move_item for sibling layout.")
                    End If
                    ValidateVisualizeDesignerInlineTabPlacement(stepNumber, operation, knownTabContainers, knownTabPages, issues)
                    ' The choropleth map needs a known data source, a shape attribute field and at
                    ' least one value measure, and every named field must exist in that source's
                    ' schema.
                    Dim mapSchema As VisualizeDesignerDataSourceSchema = Nothing
                    If String.IsNullOrWhiteSpace(operation.dataSourceName) OrElse Not dataSourceSchemas.TryGetValue(operation.dataSourceName.Trim(), mapSchema) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown data source `{If(operation.dataSourceName, "")}`.")
                    Else
                        Dim mapDimensions = NormalizeFieldList(operation.dimensionFields)
                        Dim mapMeasures = NormalizeFieldList(operation.measureFields)
                        Dim mapAttribute = (If(operation.attributeField, "")).Trim()
                        If String.IsNullOrWhiteSpace(mapAttribute) Then
                            ' When attributeField is blank, the first dimension field is used
                            ' instead. With dimensionFields ["Country", "Region"], "Country" is
                            ' checked as the attribute.
                            mapAttribute = mapDimensions.FirstOrDefault()
                        End If
                        If String.IsNullOrWhiteSpace(mapAttribute) Then
                            issues.Add($"Dashboard step {stepNumber} needs attributeField or a dimension field for the map shape attribute.")
                        ElseIf Not mapSchema.Fields.ContainsKey(mapAttribute) Then
                            issues.Add($"Dashboard step {stepNumber} references unknown map attribute field `{mapAttribute}` in `{mapSchema.Name}`.")
                        End If
                        If mapMeasures.Count = 0 Then
                            issues.Add($"Dashboard step {stepNumber} needs at least one map value measure.")
                        End If
                        For Each measureName In mapMeasures
                            If Not mapSchema.Fields.ContainsKey(measureName) Then
                                issues.Add($"Dashboard step {stepNumber} references unknown map measure `{measureName}` in `{mapSchema.Name}`.")
                            End If
                        Next
                    End If
                    Dim mapArea As DevExpress.DashboardCommon.ShapefileArea
                    ' mapArea is optional. When given, it is trimmed and must parse as a
                    ' ShapefileArea name, ignoring case.
                    If Not String.IsNullOrWhiteSpace(operation.mapArea) AndAlso Not [Enum].TryParse(operation.mapArea.Trim(), True, mapArea) Then
                        issues.Add($"Dashboard step {stepNumber} has unsupported mapArea `{operation.mapArea}`.")
                    End If
                Case "add_text"
                    ValidateNewItemIdentity(stepNumber, operation, knownItems, issues)
                    ' Text items need no data source, only non-blank text and valid inline tab
                    ' placement.
                    If String.IsNullOrWhiteSpace(operation.text) Then
                        issues.Add($"Dashboard step {stepNumber} needs text content.")
                    End If
                    If Not String.IsNullOrWhiteSpace((If(operation.relativeItemName, "")).Trim()) OrElse Not String.IsNullOrWhiteSpace((If(operation.position, "")).Trim()) Then
                        issues.Add($"Dashboard step {stepNumber} includes sibling layout fields that add operations do not apply. Add the item, then use move_item for sibling layout.")
                    End If
                    ValidateVisualizeDesignerInlineTabPlacement(stepNumber, operation, knownTabContainers, knownTabPages, issues)
                ' Every data-bound add operation shares the identity, sibling-field and
                ' tab-placement checks, plus the data source and field checks. The per-kind field
                ' requirements follow below.
                Case "add_chart", "add_scatter_chart", "add_grid", "add_pivot", "add_card", "add_gauge", "add_pie", "add_treemap", "add_geo_point_map", "add_bubble_map", "add_pie_map", "add_bound_image", "add_combo_filter", "add_list_filter", "add_tree_filter", "add_date_filter", "add_range_filter"
                    ValidateNewItemIdentity(stepNumber, operation, knownItems, issues)
                    If Not String.IsNullOrWhiteSpace((If(operation.relativeItemName, "")).Trim()) OrElse Not String.IsNullOrWhiteSpace((If(operation.position, "")).Trim()) Then
                        issues.Add($"Dashboard step {stepNumber} includes sibling layout fields that add operations do not apply. Add the item, then use move_item for sibling layout.")
                    End If
                    ValidateVisualizeDesignerInlineTabPlacement(stepNumber, operation, knownTabContainers, knownTabPages, issues)
                    Dim schema As VisualizeDesignerDataSourceSchema = Nothing
                    If String.IsNullOrWhiteSpace(operation.dataSourceName) OrElse Not dataSourceSchemas.TryGetValue(operation.dataSourceName.Trim(), schema) Then
                        issues.Add($"Dashboard step {stepNumber} references an unknown data source `{If(operation.dataSourceName, "")}`.")
                    Else
                        Dim dimensions = NormalizeFieldList(operation.dimensionFields)
                        Dim measures = NormalizeFieldList(operation.measureFields)
                        ' Every field the step binds, in any role, must exist in the schema. This
                        ' check applies to all kinds in this group, before the per-kind rules.
                        For Each fieldName In EnumerateVisualizeDesignerBindingFields(operation)
                            If Not schema.Fields.ContainsKey(fieldName) Then
                                issues.Add($"Dashboard step {stepNumber} references unknown field `{fieldName}` in `{schema.Name}`.")
                            End If
                        Next

                        ' Charts and pies need at least one dimension and one measure.
                        If normalized = "add_chart" OrElse normalized = "add_pie" Then
                            If dimensions.Count = 0 Then
                                issues.Add($"Dashboard step {stepNumber} needs at least one dimension field.")
                            End If
                            If measures.Count = 0 Then
                                issues.Add($"Dashboard step {stepNumber} needs at least one measure field.")
                            End If
                            If operation.topNCount.HasValue Then
                                If operation.topNCount.Value > 0 Then
                                    Dim topNMeasureField = (If(operation.topNMeasureField, "")).Trim()
                                    If String.IsNullOrWhiteSpace(topNMeasureField) Then
                                        ' When topNMeasureField is blank, the first measure is
                                        ' used. With measures ["Revenue", "Cost"], Top N is
                                        ' checked against "Revenue".
                                        topNMeasureField = measures.FirstOrDefault()
                                    End If
                                    If String.IsNullOrWhiteSpace(topNMeasureField) OrElse Not schema.Fields.ContainsKey(topNMeasureField) Then
                                        issues.Add($"Dashboard step {stepNumber} references unknown Top N measure `{If(operation.topNMeasureField, "")}` in `{schema.Name}`.")
                                    End If
                                    Dim dimensionTopNMode As DevExpress.DashboardCommon.DimensionTopNMode
                                    ' A null Top N mode defaults to "Top". Any other value must
                                    ' parse as DimensionTopNMode, ignoring case.
                                    If Not [Enum].TryParse(If(operation.topNMode, "Top"), True, dimensionTopNMode) Then
                                        issues.Add($"Dashboard step {stepNumber} has unsupported Top N mode `{If(operation.topNMode, "")}`.")
                                    End If
                                End If
                            End If
                        ElseIf normalized = "add_grid" Then
                            ' A grid accepts any mix of fields: one dimension and no measures
                            ' passes, and no fields at all does not.
                            If dimensions.Count + measures.Count = 0 Then
                                issues.Add($"Dashboard step {stepNumber} needs at least one field.")
                            End If
                        ElseIf normalized = "add_pivot" Then
                            ' Pivot rows may come from rowDimensionFields or from dimensionFields.
                            ' The two counts are added, so one field in either list is enough.
                            If NormalizeFieldList(operation.rowDimensionFields).Count + dimensions.Count = 0 Then
                                issues.Add($"Dashboard step {stepNumber} needs at least one pivot row dimension.")
                            End If
                            If measures.Count = 0 Then
                                issues.Add($"Dashboard step {stepNumber} needs at least one pivot value measure.")
                            End If
                        ElseIf normalized = "add_card" OrElse normalized = "add_gauge" Then
                            If measures.Count = 0 Then
                                issues.Add($"Dashboard step {stepNumber} needs at least one measure field.")
                            End If
                        ElseIf normalized = "add_treemap" Then
                            If dimensions.Count = 0 Then
                                issues.Add($"Dashboard step {stepNumber} needs at least one dimension field.")
                            End If
                            If measures.Count = 0 Then
                                issues.Add($"Dashboard step {stepNumber} needs at least one measure field.")
                            End If
                        ElseIf normalized = "add_scatter_chart" Then
                            ' The X and Y measures are resolved from the explicit fields or from
                            ' the measure list at positions 0 and 1, and both must resolve to a
                            ' non-blank name.
                            If String.IsNullOrWhiteSpace(ResolveVisualizeDesignerRoleField(operation.xMeasureField, measures, 0)) OrElse String.IsNullOrWhiteSpace(ResolveVisualizeDesignerRoleField(operation.yMeasureField, measures, 1)) Then
                                issues.Add($"Dashboard step {stepNumber} needs X and Y measure fields for the scatter chart.")
                            End If
                        ElseIf normalized = "add_geo_point_map" OrElse normalized = "add_bubble_map" OrElse normalized = "add_pie_map" Then
                            ' Latitude and longitude are resolved the same way from the dimension
                            ' list at positions 0 and 1. Bubble maps also need a weight measure,
                            ' and pie maps need at least one measure.
                            If String.IsNullOrWhiteSpace(ResolveVisualizeDesignerRoleField(operation.latitudeField, dimensions, 0)) OrElse String.IsNullOrWhiteSpace(ResolveVisualizeDesignerRoleField(operation.longitudeField, dimensions, 1)) Then
                                issues.Add($"Dashboard step {stepNumber} needs latitude and longitude fields.")
                            End If
                            If normalized = "add_bubble_map" AndAlso String.IsNullOrWhiteSpace(ResolveVisualizeDesignerRoleField(operation.weightMeasureField, measures, 0)) Then
                                issues.Add($"Dashboard step {stepNumber} needs a bubble weight measure.")
                            End If
                            If normalized = "add_pie_map" AndAlso measures.Count = 0 Then
                                issues.Add($"Dashboard step {stepNumber} needs at least one pie-map value measure.")
                            End If
                        ElseIf normalized = "add_bound_image" Then
                            ' The image field falls back to the first dimension when it is not set
                            ' explicitly.
                            If String.IsNullOrWhiteSpace(ResolveVisualizeDesignerRoleField(operation.imageField, dimensions, 0)) Then
                                issues.Add($"Dashboard step {stepNumber} needs an image field.")
                            End If
                        ElseIf normalized = "add_range_filter" Then
                            If dimensions.Count = 0 Then
                                issues.Add($"Dashboard step {stepNumber} needs a range argument dimension.")
                            End If
                            If measures.Count = 0 Then
                                issues.Add($"Dashboard step {stepNumber} needs at least one range-series measure.")
                            End If
                        ElseIf {"add_combo_filter", "add_list_filter", "add_tree_filter", "add_date_filter"}.Contains(normalized, StringComparer.OrdinalIgnoreCase) Then
                            If dimensions.Count = 0 Then
                                issues.Add($"Dashboard step {stepNumber} needs at least one dimension field.")
                            End If
                        End If

                        Dim summaryType As DevExpress.DashboardCommon.SummaryType
                        ' This check covers every kind in this group, filters included. A null
                        ' summary type defaults to "Sum", and only Sum and Average require numeric
                        ' measure fields. Fields missing from the schema were reported above and
                        ' are skipped here.
                        If Not [Enum].TryParse(If(operation.summaryType, "Sum"), True, summaryType) Then
                            issues.Add($"Dashboard step {stepNumber} has unsupported summary type `{If(operation.summaryType, "")}`.")
                        ElseIf summaryType = DevExpress.DashboardCommon.SummaryType.Sum OrElse summaryType = DevExpress.DashboardCommon.SummaryType.Average Then
                            For Each fieldName In EnumerateVisualizeDesignerMeasureBindingFields(operation)
                                Dim fieldType As Type = Nothing
                                If schema.Fields.TryGetValue(fieldName, fieldType) AndAlso Not IsNumericFieldType(fieldType) Then
                                    issues.Add($"Dashboard step {stepNumber} cannot use {summaryType} for nonnumeric field `{fieldName}`.")
                                End If
                            Next
                        End If

                        If normalized = "add_chart" OrElse normalized = "add_range_filter" Then
                            Dim chartType As DevExpress.DashboardCommon.SimpleSeriesType
                            ' Charts and range filters take a series type that defaults to "Bar".
                            ' Gauges take a view type that defaults to "CircularFull".
                            If Not [Enum].TryParse(If(operation.chartType, "Bar"), True, chartType) Then
                                issues.Add($"Dashboard step {stepNumber} has unsupported chart type `{If(operation.chartType, "")}`.")
                            End If
                        ElseIf normalized = "add_gauge" Then
                            Dim gaugeViewType As DevExpress.DashboardCommon.GaugeViewType
                            If Not [Enum].TryParse(If(operation.gaugeViewType, "CircularFull"), True, gaugeViewType) Then
                                issues.Add($"Dashboard step {stepNumber} has unsupported gaugeViewType `{If(operation.gaugeViewType, "")}`.")
                            End If
                        End If
                    End If
                ' These operations get no specific checks here, only the masterFilterMode check.
                ' Their problems can surface only during the detached replay.
                Case "set_data_source_filter", "set_measure_filter", "set_visible_data_filter", "add_hidden_dimension", "add_hidden_measure", "remove_hidden_data_item", "upsert_parameter", "remove_parameter", "set_parameter_value", "set_filter_selection", "clear_filter_selection", "set_range_selection", "upsert_format_rule", "remove_format_rule", "set_color_scheme_entry", "clear_color_scheme", "configure_measure_calculation"
                Case Else
                    ' Any operation name not listed above, including a blank one, is reported with
                    ' the text as it was submitted.
                    issues.Add($"Dashboard step {stepNumber} uses unsupported operation `{If(operation.operation, "")}`.")
            End Select
        Next

        ' The replay runs only after every static check has passed, so the issue list never mixes
        ' static findings with replay failures.
        If issues.Count = 0 Then
            ' Native commands resolve to BarItem objects of the live designer, so a plan that
            ' contains one is not replayed on a detached copy.
            If Not (If(operations, Enumerable.Empty(Of VisualizeDesignerOperation)())).Any(Function(operation) String.Equals((If(operation?.operation, "")).Trim(), "execute_native_command", StringComparison.OrdinalIgnoreCase)) Then
                Try
                    Dim snapshot = CaptureVisualizeDesignerSnapshot(dashboard)
                    ' Replaying on a dashboard built from a snapshot lets the steps be tried in
                    ' sequence while the live dashboard receives none of them.
                    Dim probe = CreateDetachedVisualizeDesignerDashboard(snapshot)
                    ' The runtime state from the snapshot is loaded onto the probe only when some
                    ' step changes the initial state and such a state was captured. Steps that
                    ' read or change that state then start from the same values as on the live
                    ' dashboard.
                    If (If(operations, Enumerable.Empty(Of VisualizeDesignerOperation)())).Any(AddressOf VisualizeOperationChangesInitialState) _
                        AndAlso snapshot.RuntimeState IsNot Nothing Then
                        Dim runtimeState = New DashboardState()
                        runtimeState.LoadFromXml(snapshot.RuntimeState)
                        WriteVisualizeInitialState(probe, runtimeState)
                    End If
                    ' Numbered the same way as the static pass. Null steps would already have
                    ' blocked the replay, so every operation here is non-null.
                    Dim probeStep As Integer = 0
                    For Each operation In (If(operations, Enumerable.Empty(Of VisualizeDesignerOperation)()))
                        probeStep += 1
                        Try
                            ApplyVisualizeDesignerOperation(probe, operation)
                        Catch ex As Exception
                            issues.Add($"Dashboard step {probeStep} could not be simulated on the projected dashboard: {ex.Message}")
                            ' The replay stops at the first failure, because later steps build on
                            ' the state the failed step should have produced and would only report
                            ' follow-on errors.
                            Exit For
                        End Try
                    Next
                Catch ex As Exception
                    ' A failure to capture the snapshot or build the detached dashboard becomes a
                    ' single issue that is not tied to any step.
                    issues.Add($"The dashboard plan could not be validated on a detached native dashboard: {ex.Message}")
                End Try
            End If
        End If

        ' An empty list means every static check and, when it ran, the detached replay succeeded.
        Return issues
    End Function

End Class
