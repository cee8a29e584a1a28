' Builds the text the Bridgit assistant receives for the Visualize dashboard designer: a fixed
' system prompt of operation rules, and a live context that is rebuilt per turn to describe the
' loaded dashboard. The context builder runs on the UI thread. It walks the bound data-source
' schemas, the dashboard items, groups and tab pages, their data items, the current selection and
' the native state XML. It then appends capability cards, the native command catalog and, when
' allowed, the sanitized dashboard XML. The same XML export also feeds the state revision, so the
' context text and the revision object are built from one enumeration and one export path. The
' designerIncludeLayout field gates whether the full XML is ever sent.
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardWin
Imports DevExpress.DashboardWin.Commands
Imports DevExpress.XtraBars

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IVisualizeDesignerPreviewHost, IVisualizeDesignerRequestPublicationHost, IVisualizeDesignerProgressHost, IVisualizeDesignerBridgitHost, IVisualizeDesignerCancellableHost

    ''' <summary>
    ''' Assembles the system prompt as Markdown in a fixed order: the role, the dashboard operation
    ''' contract, the shared native data-role guidance, and grounding rules. Saved guidance comes
    ''' last, so user text follows the built-in rules instead of replacing them. The text has no
    ''' live state; the dashboard specifics arrive separately through
    ''' BuildVisualizeDesignerBridgitContext.
    ''' </summary>
    Private Function BuildLegacyVisualizeDesignerSystemPrompt(settings As BridgeitSettings) As String
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("# Visualize Designer Bridgit")
        sb.AppendLine()
        sb.AppendLine("## Role")
        sb.AppendLine("- Help the user build and revise the currently open DevExpress dashboard from the data already bound in Visualize Designer.")
        sb.AppendLine("- Treat the live Visualize Designer context supplied on every turn as authoritative.")
        sb.AppendLine("- Use relevant connection-scoped Knowledge examples, including saved Visualize XML, as optional guidance for native DevExpress patterns. The live bound schema, current dashboard, and native command/API surface remain authoritative.")
        sb.AppendLine("- Ask one focused clarification only when the requested dashboard cannot be grounded safely in the available fields.")
        sb.AppendLine()
        sb.AppendLine("## Dashboard operation contract")
        sb.AppendLine("- Return responseKind `apply` for typed dashboard operations, `replace_dashboard_xml` for advanced Designer changes, `undo_last` to restore the last Bridgit-applied design, or `answer_only` only when no design change is requested or a required detail is genuinely missing.")
        sb.AppendLine("- For `apply`, return operations in the exact order they should appear. The host validates the entire plan first, then applies each operation visibly through the DevExpress dashboard object model.")
        sb.AppendLine("- Typed operations include `configure_grid_columns`, `set_card_layout_template`, `set_layout_weights`, `add_chart_series`, and `configure_chart_axes` in addition to the standard create, bind, configure, filter, caption, layout, native-command, and removal operations.")
        sb.AppendLine("- Every typed operation creates or configures standard DevExpress dashboard objects—the same item types exposed by the Visualize ribbon. Never describe or request a custom, substitute, or Bridgit-specific dashboard control.")
        sb.AppendLine("- Use `execute_native_command` when the live context lists the exact native Visualize command for an immediate action, or when the user explicitly asks to open that native editor or settings dialog. Set nativeCommandName to that exact command name. Set targetItemName when the command is contextual. For an Insert command, newItemName gives the newly created native object a stable identifier and title optionally sets its caption. For native check commands use nativeCheckState toggle/checked/unchecked. For native edit commands and native galleries use nativeCommandValue; gallery values must match an exact value listed in the live command catalog. This executes the existing DevExpress command; it never creates a custom control.")
        sb.AppendLine("- A native command that launches an interactive editor or settings dialog does not by itself apply values inside that dialog. When the user expects exact values to be applied autonomously, use a typed/object-model operation when available or validated complete DevExpress XML; only open the dialog when that is the requested result.")
        sb.AppendLine("- After a native Insert command, use `bind_native_item` to bind its standard DevExpress data roles. Set itemName, dataSourceName, exact live fields, and title when the requested native caption should be applied during binding. bind_native_item may also set tabName for direct placement into a uniquely named existing page, with containerItemName when needed. Primary dimensionFields/measureFields cover common arguments and values. Use rowDimensionFields/columnDimensionFields for pivots; seriesDimensionFields; targetMeasureFields for card or gauge targets; tooltipDimensionFields/tooltipMeasureFields; latitudeField/longitudeField; attributeField; imageField/imageAltTextField; xMeasureField/yMeasureField; and weightMeasureField/colorMeasureField for specialized native roles.")
        sb.AppendLine("- `add_tab_container` creates the standard DevExpress TabContainerDashboardItem with its native initial `Page 1`. It may also receive already-created itemNames and optional matching tabNames. Add child items before a container that references them, or create the container and items first and then use `place_item_in_tab`.")
        sb.AppendLine("- Use `add_tab_page` with containerItemName set to the existing native Tab Container and tabName set to the new page caption. itemName is only an optional new page component identifier. A dedicated add operation may set tabName to place the new item directly into a uniquely named existing page; include containerItemName when page names are ambiguous. Use `place_item_in_tab` to put an existing item into an existing page; prefer the exact tabName and leave tabIndex null unless the user explicitly identifies a page by index. Use createNewTab only when placement should create the page as part of that same operation. Use `move_item` only for Above/Below/Left/Right sibling layout positioning; it does not place an item inside a tab.")
        ' The unbracketed dataItemId named here is the "configuration ID" value that
        ' AppendVisualizeDesignerDataItemContext writes for each data item, so the model can copy
        ' it straight from the context.
        sb.AppendLine("- Use `configure_data_item` with the exact unbracketed dataItemId shown in live context. dataItemFieldName remains compatibility input only and is rejected when one source field has multiple roles. Use topNMeasureId for an exact existing Top N measure.")
        sb.AppendLine("- Before a caption-only change, compare grouping or summary assertions in the request with the live data-item metadata. A mismatch requires one clarification with no mutation; parenthetical grouping text is not implicit permission to change the grouping.")
        sb.AppendLine("- Use `add_calculated_field` to create or update a native DevExpress calculated field on an existing DashboardObjectDataSource. Set dataSourceName, calculatedFieldName, calculatedFieldExpression, calculatedFieldType (`String`, `Integer`, `Float`, `Double`, `Decimal`, `DateTime`, or `Boolean`), and calculatedFieldDataMember only when the source requires it. Put calculated-field operations before widgets that bind them. When the user supplies the source, name, and expression, execute the operation without asking whether to use XML or open the editor.")
        ' Filter strings refer to data items through the bracketed "filter token" form, which
        ' AppendVisualizeDesignerDataItemContext also lists, along with any existing item and
        ' visible-data filters.
        sb.AppendLine("- Use `set_item_filter` with itemName and a DevExpress filterString grounded in the target item's configured data items. Filters run after that item's grouping and aggregation. For a date dimension grouped by Year, compare its native data-item ID directly to numeric years; do not compare it with full date literals or apply GetYear again. Apply the same contextual rule to every grouped dimension and summarized measure. The host validates and maps source field names to native data-item IDs.")
        sb.AppendLine("- Use `set_pie_labels` with labelContentType, tooltipContentType, labelPosition, numericFormatType, numericUnit, precision, and includeGroupSeparator. Leave optional numeric and Boolean fields null when the user did not request them; zero and false are real settings, not omission markers.")
        sb.AppendLine("- `add_chart` and `add_pie` support Top/Bottom N directly with topNCount, optional topNMeasureField, topNMode Top/Bottom, and showOthers. For master filters, set masterFilter true and masterFilterMode `Single` or `Multiple` exactly as requested. Use these typed fields instead of advanced XML when they cover the request.")
        sb.AppendLine("- `add_gauge` uses measureFields as actual values, optional targetMeasureFields paired by index, optional seriesDimensionFields (dimensionFields are the fallback), and gaugeViewType. A native gauge does not require a series or grouping dimension. Use `CircularHalf` for a half-circle gauge.")
        sb.AppendLine("- `add_treemap` uses dimensionFields as native hierarchy arguments and measureFields as values.")
        sb.AppendLine("- Choosing typed operations, exact native commands, or advanced XML is an internal execution decision. Never ask the user which representation to use or whether to open an editor. If the requested change is grounded in the live schema, choose the safest supported path and apply it.")
        sb.AppendLine("- Pie label and tooltip content values are None, Argument, Percent, ArgumentAndPercent, Value, ArgumentAndValue, ValueAndPercent, or ArgumentValueAndPercent. Label position is Outside or Inside. Numeric format is Auto, General, Number, Currency, Scientific, Percent, or Custom.")
        sb.AppendLine("- When a requested capability has no matching typed operation or live native command, do not refuse merely because it is absent from the typed list. Only then return `replace_dashboard_xml` with dashboardXml containing a complete updated DevExpress dashboard definition derived from the full current XML.")
        sb.AppendLine("- Every requested design detail must be represented. Never submit a partial typed plan that silently omits filters, Top N, sorting, formatting, layout, interactivity, calculations, or another requested setting; use `replace_dashboard_xml` for the complete change instead.")
        sb.AppendLine("- For `replace_dashboard_xml`, copy the complete current XML and edit it minimally. Preserve all existing bound data-source declarations, names, and types exactly; preserve unrelated items and settings; use only fields from the live schema; and change only what the user requested. Mirror the exact element/child structure shown by the current XML or a retrieved known-good Visualize example; do not invent attributes or collapse complex configuration elements into guessed self-closing nodes. Never add an external connection, executable content, or an invented data source.")
        sb.AppendLine("- Advanced XML must use DevExpress serialized names rather than .NET class names: standard item elements include Chart, Grid, Pie, Card, ComboBox, TextBox, and TabContainer; data-item references use DefaultId. A standard tab container serializes tab pages as Pages/Page and its layout as LayoutTabContainer/LayoutTabPage. Return well-formed XML and verify every opening element has the correct closing element.")
        sb.AppendLine("- Use exact dataSourceName and field names from the live context. Never invent or approximate a field, data source, or existing item identifier.")
        sb.AppendLine("- For new dashboard requests, normally clear the existing dashboard first, set a useful dashboard title, then add filters and visuals in presentation order.")
        sb.AppendLine("- Preserve the current dashboard unless the user asks to replace it or the requested revision requires a named item to be removed and recreated.")
        sb.AppendLine("- Use dimensionFields for categories, dates, and grouping fields. Use measureFields for summarized values. summaryType supports Sum, Count, CountDistinct, Average, Min, and Max.")
        sb.AppendLine("- chartType supports DevExpress SimpleSeriesType values such as Bar, StackedBar, Line, Spline, Area, StackedArea, and Point.")
        sb.AppendLine("- Do not claim that a dashboard change succeeded in `answer`; the host appends the authoritative apply result after the operation contract is executed.")
        sb.AppendLine("- Set voiceCompletion to one brief, natural past-tense sentence the host may speak only after a successful apply. Do not repeat the full request or include a starting acknowledgement.")
        sb.AppendLine()
        ' The data-role guidance is inserted between the contract and the safety section, so its
        ' wording comes from VisualizeDesignerBridgitGuidance rather than from this method.
        sb.AppendLine(VisualizeDesignerBridgitGuidance.BuildNativeDataRoleGuidance())
        sb.AppendLine()
        sb.AppendLine("## Grounding and safety")
        sb.AppendLine("- Use bound schema metadata, not web results or business-domain guesses, to choose dashboard fields.")
        sb.AppendLine("- Do not request or expose row-level values merely to construct a dashboard. Field names, types, row counts, and current dashboard metadata are sufficient unless the user explicitly asks for analysis.")
        sb.AppendLine("- Keep the design database-, customer-, and industry-neutral unless the active view, bound fields, saved prompt, or user request supplies domain language.")
        sb.AppendLine()

        ' A null settings object or a blank or whitespace-only saved prompt leaves the section out
        ' completely, so no empty heading is emitted.
        If settings IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(settings.SystemPrompt) Then
            sb.AppendLine("## Saved Dashboard Guidance")
            sb.AppendLine(settings.SystemPrompt)
            sb.AppendLine()
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Works as a toggle for the ribbon button. It hides the Bridgit dock only when that dock is
    ''' both docked in this form and currently shown.
    ''' </summary>
    Private Sub BtnBuildWithBridgitDesigner_ItemClick(sender As Object, e As ItemClickEventArgs)
        ' In every other case, such as when the dock is hidden or docked in a different host, the
        ' click pins Bridgit to this designer.
        If BridgeIt_Form.IsDockedInHost(Me) AndAlso IsStandaloneBridgitDockShown() Then
            HideStandaloneBridgitDock(False)
        Else
            PinStandaloneBridgitToVisualizeDesigner()
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string when no dashboard is loaded and when anything throws during save or
    ''' sanitizing. Callers therefore treat a blank result as "no XML available" and not as an
    ''' error.
    ''' </summary>
    Private Function TryExportVisualizeDesignerLayoutXml() As String
        Try
            If DashboardDesigner1?.Dashboard Is Nothing Then
                Return ""
            End If
            ' The dashboard is serialized into memory, and the bytes are decoded as UTF-8 before
            ' sanitizing, so the model only ever sees the sanitized text.
            Using ms As New System.IO.MemoryStream
                DashboardDesigner1.Dashboard.SaveToXml(ms)
                Return VisualizeDesignerBridgitGuidance.SanitizeDashboardXmlForModel(Encoding.UTF8.GetString(ms.ToArray))
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Parameterless entry point that asks for the complete capability catalog and the native
    ''' commands. It includes full XML only when the saved layout setting allows it.
    ''' </summary>
    Private Function BuildVisualizeDesignerBridgitContext() As String Implements IVisualizeDesignerBridgitHost.BuildVisualizeDesignerBridgitContext
        Dim selection = VisualizeDesignerCapabilityCatalog.Default.CreateCompleteSelection()
        Return BuildVisualizeDesignerBridgitContext(New VisualizeDesignerContextRequest() With {
            .CapabilityIds = selection.capabilityIds,
            .IncludeFullDashboardXml = designerIncludeLayout,
            .IncludeNativeCommands = True
        })
    End Function

    ''' <summary>
    ''' Builds the per-turn context as Markdown. The sections always run in the same order, and a
    ''' request can cut the output short after the state XML.
    ''' </summary>
    Private Function BuildVisualizeDesignerBridgitContext(request As VisualizeDesignerContextRequest) As String _
        Implements IVisualizeDesignerBridgitHost.BuildVisualizeDesignerBridgitContext
        ' The dashboard, the designer and its selection belong to the UI thread. A call from
        ' another thread re-enters this method synchronously through Invoke with the same request
        ' and returns that result.
        If Me.InvokeRequired Then
            Return Me.Invoke(Of String)(Function() BuildVisualizeDesignerBridgitContext(request))
        End If

        ' A null request is replaced with a new instance that has the class's default property
        ' values.
        request = If(request, New VisualizeDesignerContextRequest())
        ' With no dashboard, a one-line message replaces the whole context, and none of the later
        ' sections are emitted.
        Dim v = DashboardDesigner1?.Dashboard
        If v Is Nothing Then
            Return "The Visualize Designer does not currently have a dashboard loaded."
        End If

        ' A missing current view yields a blank view name; it does not throw.
        Dim currentView As ViewInfo = GlobalVars.RunInfo.ReturnView()
        Dim schemas = CaptureVisualizeDesignerDataSourceSchemas(v)
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("## Active view")
        sb.AppendLine($"- View name: {If(currentView?.ViewName, "")}")
        sb.AppendLine($"- Dashboard platform: {GetType(Dashboard).Assembly.GetName().Name} {GetType(Dashboard).Assembly.GetName().Version}")
        ' Getting the revision exports and sanitizes the dashboard XML once more, even when the
        ' full XML is not added later.
        sb.AppendLine($"- State revision: {GetVisualizeDesignerStateRevision().Revision}")
        ' The health line lets the model see why mutations might fail. designerBridgitHostFailure
        ' is only shown in the unhealthy case.
        sb.AppendLine($"- Bridgit mutation host: {If(designerBridgitHostHealthy, "healthy", "unhealthy — " & designerBridgitHostFailure)}")
        sb.AppendLine($"- Bound data sources: {schemas.Count}")
        sb.AppendLine($"- Dashboard items: {v.Items.Count}")
        sb.AppendLine()
        sb.AppendLine("## Bound data schema")
        sb.AppendLine("No row values are included. Field types describe whether a field is a likely dimension or measure.")

        If schemas.Count = 0 Then
            sb.AppendLine("- No bound data sources are currently available.")
        Else
            ' Data sources and their fields are sorted case-insensitively, so the text stays
            ' stable between turns when nothing has changed.
            For Each schema As VisualizeDesignerDataSourceSchema In schemas.Values.OrderBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase)
                sb.AppendLine()
                sb.AppendLine($"### `{schema.Name}`")
                ' A negative row count is treated as unknown and left out. Zero is still printed
                ' as a real count.
                If schema.RowCount >= 0 Then
                    sb.AppendLine($"- Rows currently bound: {schema.RowCount}")
                End If
                ' A source without field metadata gets one explanatory line. Continue For then
                ' skips the field loop for that source.
                If schema.Fields.Count = 0 Then
                    sb.AppendLine("- Field schema is unavailable for this data source.")
                    Continue For
                End If
                For Each field In schema.Fields.OrderBy(Function(pair) pair.Key, StringComparer.OrdinalIgnoreCase)
                    ' Each field line pairs the friendly type with a dimension-or-measure hint
                    ' that comes from the same field value.
                    sb.AppendLine($"- `{field.Key}` — {GetFriendlyFieldType(field.Value)} — {GetFieldRoleHint(field.Value)}")
                Next
            Next
        End If

        sb.AppendLine()
        sb.AppendLine("## Current native dashboard objects")
        ' The enumeration is materialized into a list because it is checked for emptiness first
        ' and then iterated.
        Dim currentObjects = EnumerateVisualizeDesignerDashboardObjects(v).ToList()
        If currentObjects.Count = 0 Then
            sb.AppendLine("- None")
        Else
            For Each currentObject In currentObjects
                ' Top-level objects have no parent container and show an empty parent name.
                Dim parentName = If(currentObject.ParentContainer?.ComponentName, "")
                sb.AppendLine($"- `{currentObject.ComponentName}` — {currentObject.GetType().Name} — caption `{If(currentObject.Name, "")}` — parent `{parentName}`")
                ' The data-item lines are indented under their owning object. Objects that do not
                ' hold data items add nothing here.
                AppendVisualizeDesignerDataItemContext(sb, currentObject)
            Next
        End If

        sb.AppendLine()
        sb.AppendLine("## Current Designer selection")
        sb.AppendLine($"- Selected item: `{If(DashboardDesigner1?.SelectedDashboardItem?.ComponentName, "")}`")
        ' Only tab containers found directly in the dashboard Items are reported, each with the
        ' page that is currently selected.
        For Each tabContainer In v.Items.Cast(Of DashboardItem)().OfType(Of TabContainerDashboardItem)()
            sb.AppendLine($"- Tab container `{tabContainer.ComponentName}` selected page: `{If(DashboardDesigner1.GetSelectedTabPage(tabContainer.ComponentName), "")}`")
        Next

        sb.AppendLine("## Current native interaction and parameter state (not underlying rows)")
        ' The state XML is written unformatted on one line. It holds interaction and parameter
        ' state, not data rows.
        sb.AppendLine(DashboardDesigner1.GetDashboardState().SaveToXml().ToString(System.Xml.Linq.SaveOptions.DisableFormatting))

        ' SummaryOnly stops after the state XML and skips the capability cards, native commands
        ' and dashboard XML.
        If request.SummaryOnly Then
            Return sb.ToString()
        End If

        ' A null or empty CapabilityIds falls back to the complete catalog. For example, a request
        ' with no IDs gets the same cards as the parameterless overload.
        Dim capabilityIds = If(request.CapabilityIds, New List(Of String))
        If capabilityIds.Count = 0 Then
            capabilityIds = VisualizeDesignerCapabilityCatalog.Default.CreateCompleteSelection().capabilityIds
        End If
        sb.AppendLine()
        sb.AppendLine(VisualizeDesignerCapabilityCatalog.Default.BuildCapabilityCards(capabilityIds))
        ' The native command catalog is added only when the request asks for it. The request's
        ' default value controls this when the request was null.
        If request.IncludeNativeCommands Then
            AppendNativeVisualizeDesignerCommandCatalog(sb)
        End If

        ' Full XML needs both the saved setting and the request flag. If either one is false, the
        ' "disabled" note is written instead.
        If designerIncludeLayout AndAlso request.IncludeFullDashboardXml Then
            Dim layoutXml = TryExportVisualizeDesignerLayoutXml()
            ' A failed or empty export leaves out the XML section without any note, because
            ' TryExportVisualizeDesignerLayoutXml returns a blank string on failure.
            If Not String.IsNullOrWhiteSpace(layoutXml) Then
                sb.AppendLine()
                sb.AppendLine("## Current DevExpress dashboard XML")
                sb.AppendLine(layoutXml)
            End If
        Else
            sb.AppendLine()
            sb.AppendLine("## Layout detail")
            sb.AppendLine("Full dashboard XML is disabled by the saved Visualize Designer Bridgit settings.")
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Produces the revision that callers compare to detect dashboard changes. It is built from the
    ''' sanitized XML, the dashboard and the number of enumerated objects.
    ''' </summary>
    Private Function GetVisualizeDesignerStateRevision() As DashboardStateRevision _
        Implements IVisualizeDesignerBridgitHost.GetVisualizeDesignerStateRevision
        ' A disposed or disposing form returns an empty revision before any Invoke is attempted,
        ' because invoking on a disposed control throws.
        If IsDisposed OrElse Disposing Then
            Return New DashboardStateRevision()
        End If
        ' Calls from other threads re-enter this method on the UI thread, and that call repeats
        ' the disposal check there.
        If Me.InvokeRequired Then
            Return Me.Invoke(Of DashboardStateRevision)(AddressOf GetVisualizeDesignerStateRevision)
        End If
        Dim currentDashboard = DashboardDesigner1?.Dashboard
        If currentDashboard Is Nothing Then
            Return New DashboardStateRevision()
        End If
        ' The object count comes from the same enumeration the context lists. A failed export
        ' passes an empty XML string, not Nothing.
        Return DashboardStateRevision.FromDashboardXml(
            TryExportVisualizeDesignerLayoutXml(),
            currentDashboard,
            EnumerateVisualizeDesignerDashboardObjects(currentDashboard).Count())
    End Function

    ''' <summary>
    ''' Collects items, then groups, then tab pages of top-level tab containers, in that order. A
    ''' reference appears only once even when it shows up in several collections. A null dashboard
    ''' yields an empty list.
    ''' </summary>
    Private Shared Function EnumerateVisualizeDesignerDashboardObjects(sourceDashboard As Dashboard) As IEnumerable(Of DashboardItem)
        Dim objects As New List(Of DashboardItem)
        If sourceDashboard Is Nothing Then
            Return objects
        End If

        ' Duplicates are detected by reference identity using Is, not by name. Each check scans
        ' the list, so the cost grows with the square of the object count.
        For Each item In sourceDashboard.Items
            If Not objects.Any(Function(current) current Is item) Then
                objects.Add(item)
            End If
        Next
        ' Groups are kept in the same list as items, so the context and the revision count treat
        ' them as dashboard objects too.
        For Each group In sourceDashboard.Groups
            If Not objects.Any(Function(current) current Is group) Then
                objects.Add(group)
            End If
        Next
        ' Only tab containers held directly in Items are searched for pages. Their pages are
        ' appended after all items and groups.
        For Each tabContainer In sourceDashboard.Items.Cast(Of DashboardItem)().OfType(Of TabContainerDashboardItem)()
            For Each page In tabContainer.TabPages
                If Not objects.Any(Function(current) current Is page) Then
                    objects.Add(page)
                End If
            Next
        Next
        Return objects
    End Function

    ''' <summary>
    ''' Writes one indented line per data item of a data-bound dashboard item, followed by any
    ''' item-level filters.
    ''' </summary>
    Private Shared Sub AppendVisualizeDesignerDataItemContext(sb As System.Text.StringBuilder, dashboardItem As DashboardItem)
        Dim dataItemContainer = TryCast(dashboardItem, DataDashboardItem)
        ' Dashboard objects that are not DataDashboardItem, such as groups or tab pages, add
        ' nothing, and neither does a call with a null builder.
        If sb Is Nothing OrElse dataItemContainer Is Nothing Then
            Return
        End If
        Dim dataItems = EnumerateVisualizeDesignerDataItems(dataItemContainer).ToList()
        For Each dataItem In dataItems
            ' The attribute list always starts with the data item's type name. Role-specific
            ' attributes are then added in a fixed order.
            Dim attributes As New List(Of String) From {dataItem.GetType().Name}
            Dim dimensionItem = TryCast(dataItem, Dimension)
            If dimensionItem IsNot Nothing Then
                ' Every dimension reports its date-time group interval, even when the bound field
                ' is not a date.
                attributes.Add($"group interval {dimensionItem.DateTimeGroupInterval}")
            End If
            ' Hidden dimensions and hidden measures are found by checking membership in the item's
            ' hidden collections; nothing on the data item itself marks them.
            If dimensionItem IsNot Nothing AndAlso dataItemContainer.HiddenDimensions.Contains(dimensionItem) Then
                attributes.Add("hidden dimension")
            End If
            Dim measureItem = TryCast(dataItem, Measure)
            If measureItem IsNot Nothing Then
                attributes.Add($"summary {measureItem.SummaryType}")
            End If
            If measureItem IsNot Nothing AndAlso dataItemContainer.HiddenMeasures.Contains(measureItem) Then
                attributes.Add("hidden measure")
            End If
            ' A measure-level filter is listed only when it is not blank. Measures without one
            ' show only their summary type.
            If measureItem IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(measureItem.FilterString) Then
                attributes.Add($"measure filter {measureItem.FilterString}")
            End If
            ' Format details are written only when a NumericFormat object exists. When it exists,
            ' all four properties are listed even if they hold default values.
            If dataItem.NumericFormat IsNot Nothing Then
                attributes.Add($"format {dataItem.NumericFormat.FormatType}")
                attributes.Add($"unit {dataItem.NumericFormat.Unit}")
                attributes.Add($"precision {dataItem.NumericFormat.Precision}")
                attributes.Add($"group separator {dataItem.NumericFormat.IncludeGroupSeparator}")
            End If
            ' As a worked case, a visible Measure with Sum, no measure filter and no NumericFormat
            ' yields the attribute text "Measure; summary Sum", following its ID, its bracketed
            ' filter token, its field and its role.
            sb.AppendLine($"  - configuration ID `{dataItem.UniqueId}`; filter token `[{dataItem.UniqueId}]`; field `{dataItem.DataMember}`; role `{dataItem.GetType().Name}` — {String.Join("; ", attributes)}")
        Next
        ' The item-level filter and the visible-data filter are reported separately, and each is
        ' skipped when blank. This lets the model see the filters that already apply before it
        ' plans set_item_filter.
        If Not String.IsNullOrWhiteSpace(dataItemContainer.FilterString) Then
            sb.AppendLine($"  - current native item filter: `{dataItemContainer.FilterString}`")
        End If
        If Not String.IsNullOrWhiteSpace(dataItemContainer.VisibleDataFilterString) Then
            sb.AppendLine($"  - current visible-data filter: `{dataItemContainer.VisibleDataFilterString}`")
        End If

    End Sub

End Class
