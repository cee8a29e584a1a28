' Prepares dashboard text for a responder that returns dashboard edit plans. One function parses a
' dashboard XML string, removes each DataSource child of ObjectDataSource elements, and
' re-serializes the result. The other two functions return fixed multi-line guidance blocks that
' set out the response kinds, operations, data-role conventions and filter scopes such a reply is
' expected to follow. The module has no fields, so the three functions share no state and can be
' called in any order. The sanitizer turns every failure into an empty string instead of throwing,
' and the guidance builders take no input and return identical text on every call.
Imports System.IO
Imports System.Xml

Friend Module VisualizeDesignerBridgitGuidance

    ''' <summary>
    ''' Returns the input re-serialized with each direct DataSource child of every ObjectDataSource
    ''' element removed. Elements are matched by local name only, so a namespace on them does not
    ''' affect matching. Blank input, malformed markup and markup containing a DTD all yield an
    ''' empty string, so a caller cannot tell these cases apart by the result alone.
    ''' </summary>
    Friend Function SanitizeDashboardXmlForModel(ByVal value As String) As String

        ' Null, empty and whitespace-only values return before any parsing, so the Try block below
        ' only ever sees text with at least one non-whitespace character.
        If String.IsNullOrWhiteSpace(value) Then Return ""

        Try

            ' Trim runs before the U+FEFF byte-order marks are removed, so a mark preceded by
            ' whitespace is still stripped, whereas whitespace that follows a mark is left in
            ' place by this line. TrimStart removes repeated marks as well, so two leading marks
            ' before the root element both go.
            Dim xml = value.Trim().TrimStart(ChrW(&HFEFF))

            ' A fixed three-character prefix is also removed when it is still present after the
            ' previous step. The ordinal comparison matches exactly those characters, only one
            ' occurrence is cut, and TrimStart then drops whitespace that followed it.
            If xml.StartsWith("ï»¿", StringComparison.Ordinal) Then xml = xml.Substring(3).TrimStart()

            ' Prohibit makes the reader throw on any DOCTYPE declaration, which the Catch below
            ' turns into an empty result. A null resolver keeps the reader from resolving external
            ' resources.
            Dim settings As New XmlReaderSettings With {
                .DtdProcessing = DtdProcessing.Prohibit,
                .XmlResolver = Nothing
            }

            ' Declared outside both Using blocks so the parsed tree stays usable after the readers
            ' are disposed.
            Dim document As XDocument

            ' The nested Using blocks dispose the StringReader and the XmlReader even when Load
            ' throws, before control reaches the Catch.
            Using stringReader As New StringReader(xml)

                Using reader = XmlReader.Create(stringReader, settings)

                    ' Load consumes the whole reader and builds the complete in-memory tree, so
                    ' disposing both readers right afterwards does not affect the edits that
                    ' follow.
                    document = XDocument.Load(reader, LoadOptions.None)

                End Using

            End Using

            ' ToArray takes a snapshot of the matches before any node is removed, because removing
            ' nodes while Descendants is still being enumerated lazily would disturb that
            ' enumeration. The comparison is ordinal and case-sensitive, so an element spelled
            ' objectdatasource is not matched.
            For Each element In document.Descendants().Where(
                Function(item) String.Equals(item.Name.LocalName, "ObjectDataSource", StringComparison.Ordinal)).ToArray()

                ' Elements() looks only at direct children, so a DataSource nested deeper inside
                ' ObjectDataSource, or one under any other parent, stays in the output. Example:
                ' an ObjectDataSource with children Name, DataSource and DataSource keeps only
                ' Name. This list is also materialized because its members are removed from the
                ' same child collection during the loop.
                For Each dataSourceNode In element.Elements().Where(
                    Function(child) String.Equals(child.Name.LocalName, "DataSource", StringComparison.Ordinal)).ToArray()

                    ' Remove detaches the node together with its entire subtree; the attributes
                    ' and other children of the enclosing ObjectDataSource are untouched.
                    dataSourceNode.Remove()

                Next

            Next

            ' DisableFormatting writes the tree without added indentation or line breaks,
            ' producing one compact string. Input with no matching elements is still returned
            ' re-serialized, so it need not equal the original text character for character.
            Return document.ToString(SaveOptions.DisableFormatting)

        Catch

            ' Every exception is swallowed and mapped to an empty string, for example mismatched
            ' tags such as <a><b></a>, a prohibited DOCTYPE, or text that has no root element once
            ' the prefixes are stripped.
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Returns a fixed block of guidance text: a heading line followed by hyphen-prefixed rules on
    ''' the allowed response kinds, the typed operation names and their parameters, and when to fall
    ''' back to native commands, complete XML or an answer-only stand-down with a reason code. It
    ''' has no parameters and no side effects.
    ''' </summary>
    Friend Function BuildOperationContractGuidance() As String

        ' String.Join places ControlChars.NewLine (carriage return plus line feed) only between
        ' consecutive arguments, so the result neither starts nor ends with a line break, and a
        ' caller that appends another section must add its own separator. Each rule is one string
        ' argument, so editing a rule means editing that single literal. The leading ## and the
        ' backticks are plain characters for the reader of the text; nothing here escapes or
        ' renders them.
        Return String.Join(ControlChars.NewLine,
            "## Live dashboard operation contract",
            "- Return responseKind `apply`, `replace_dashboard_xml`, `undo_last`, `request_context`, or `answer_only`.",
            "- Use request_context internally when additional capability cards, native commands, examples, or complete current XML may resolve the request. Set requestedCapabilityIds and the request flags, and use standDownReasonCode `missing_context`. Never show an intermediate context request to the user.",
            "- Typed operations are clear_dashboard, set_dashboard_title, add_calculated_field, add_text, add_image, add_bound_image, add_chart, add_scatter_chart, add_grid, add_pivot, add_card, add_gauge, add_pie, add_treemap, add_choropleth_map, add_geo_point_map, add_bubble_map, add_pie_map, add_combo_filter, add_list_filter, add_tree_filter, add_date_filter, add_range_filter, add_group, add_tab_container, add_tab_page, place_item_in_tab, move_item, set_layout_weights, configure_data_item, configure_grid_columns, set_card_layout_template, add_chart_series, configure_chart_axes, set_item_filter, set_pie_labels, set_properties, remove_item, set_item_caption, execute_native_command, and bind_native_item.",
            "- All operations use native DevExpress dashboard objects exposed by Visualize. Never create or describe a custom or Bridgit-specific control.",
            "- Use execute_native_command for an immediate native action or an explicitly requested native dialog. Use the exact nativeCommandName, targetItemName for contextual commands, newItemName for Insert commands, nativeCheckState for checks, and an exact listed nativeCommandValue for edits or galleries.",
            "- A dialog-launch command does not apply values inside the dialog. For autonomous exact settings, use typed object-model operations or validated complete DevExpress XML.",
            "- After a native Insert command, use bind_native_item with the same itemName, exact dataSourceName, exact live fields, and title when the native item needs its requested caption applied during binding. bind_native_item may also set tabName for direct placement into a uniquely named existing page, with containerItemName when needed. Common roles use dimensionFields and measureFields; specialized roles use the role-specific fields in the contract.",
            "- add_tab_container creates the named pages in tabNames, or native Page 1 when both tabNames and itemNames are empty. Optional itemNames places each already-created item on the corresponding named page; provide one tab name per item or omit tabNames for default names. Empty named pages are immediately available to later operations in the same plan. For add_tab_page, containerItemName is the existing native Tab Container and tabName is the new page caption; itemName is only an optional new page component identifier. A dedicated add operation may set tabName to place the new item directly into a uniquely named page; include containerItemName when page names are ambiguous. place_item_in_tab remains available for an existing item. Prefer exact tabName and leave tabIndex null unless the request explicitly uses an index. move_item only controls sibling layout.",
            "- itemName is a stable internal identity and must be unique even when two requested controls share the same visible caption. Use distinct itemName values and the same title when captions intentionally repeat.",
            "- configure_data_item targets an exact unbracketed dataItemId from live context or host validation feedback. For an item created earlier in the same plan, its generated IDs are not yet known: leave dataItemId empty and use the exact bound dataItemFieldName when it has a unique role. Never invent a configuration ID or use a role label as an ID. Ambiguous fields remain rejected; use the exact IDs returned by the host to distinguish roles. topNMeasureId takes an exact existing measure ID. Configuration can set summaries, date grouping, numeric formatting, and Top/Bottom N without recreating the item.",
            "- Put shared requested numeric formatting directly on each add_* or bind_native_item operation: numericFormatType, numericUnit, precision, and includeGroupSeparator apply to its measures, including both actual and target gauge/card measures. Use separate configure_data_item steps only for settings that differ by field. Whole-dollar currency means Currency, Ones, precision 0; include group separators when requested. Before returning, check that every requested widget and formatting detail has a corresponding operation; a description in answer or postconditions does not apply it.",
            "- For configure_data_item dateTimeGroupInterval, DayMonthYear groups by the full calendar date and keeps different months and years distinct. Day groups by the day number within a month (1 through 31); Month groups by month number across years. Use MonthYear for distinct calendar months and None to preserve complete date-time values. Choose the interval that matches the requested aggregation, independently of the display format.",
            "- configure_grid_columns sets captions by exact dataItemId and optionally reorders columns using columnOrderDataItemIds. Reordering must be a complete permutation of every existing column data-item ID; the adapter preserves the original column objects and formatting.",
            "- set_card_layout_template sets Stretched, Compact, or Centered on an existing native card item. Treat a requested lightweight card layout as Compact.",
            "- set_layout_weights requires layoutWeights with a positive weight for every direct sibling under one parent. The host normalizes the complete set to 100 predictably.",
            "- add_chart_series appends one native series to an existing chart without rebuilding prior series. Set seriesMeasureField, seriesSummaryType, seriesType, optional paneName or paneIndex, and plotOnSecondaryAxis. configure_chart_axes targets that same exact pane and sets primary/secondary Y-axis titles and optional title visibility.",
            "- set_properties applies reviewed public scalar, enum, color, font, date, and nested option properties from the selected local capability cards. Set itemName to a dashboard item, optionally exact dataItemId to one of its bound data items (dataItemFieldName is compatibility-only), and properties to exact propertyPath/value pairs. Use itemName `dashboard` for dashboard-level properties. Complex collections still require their typed adapter, native command, or validated XML.",
            "- add_calculated_field creates or updates a native DevExpress calculated field on an existing DashboardObjectDataSource. Set dataSourceName, calculatedFieldName, calculatedFieldExpression, calculatedFieldType (String, Integer, Float, Double, Decimal, DateTime, or Boolean), and calculatedFieldDataMember only when the source requires it. Execute calculated-field steps before binding widgets that use them. Do not ask whether to use XML when these fields are supplied.",
            "- set_item_filter targets one data-bound item and uses a DevExpress filterString grounded in that item's configured data items. Filters are evaluated after the item's grouping and aggregation: if Date_Listed is a Year dimension, compare it directly to year numbers such as `[Date_Listed] >= 2016`; do not compare it to full date literals or wrap it in GetYear again. Apply the same contextual rule to every grouped dimension and summarized measure. Use this instead of XML for item filters.",
            "- set_pie_labels controls label and tooltip content and can also set numericFormatType, numericUnit, precision, and includeGroupSeparator. Pie content values are None, Argument, Percent, ArgumentAndPercent, Value, ArgumentAndValue, ValueAndPercent, or ArgumentValueAndPercent.",
            "- move_item accepts only Above, Below, Left, or Right with both itemName and relativeItemName. Do not emit a move step without both identities.",
            "- Leave optional numeric and Boolean values null when they are not requested. Zero and false are real values, not omission markers.",
            "- add_chart and add_pie support topNCount, topNMeasureField, topNMode, and showOthers. For master filters, set masterFilter true and masterFilterMode Single or Multiple exactly as requested.",
            "- add_gauge uses measureFields as actual values, optional targetMeasureFields paired by index, optional seriesDimensionFields (dimensionFields are the fallback), and gaugeViewType. A gauge does not require a series dimension. Use CircularHalf for a half-circle gauge.",
            "- add_treemap uses dimensionFields as its native hierarchy arguments and measureFields as values.",
            "- add_pivot uses rowDimensionFields (or dimensionFields), columnDimensionFields, and measureFields. add_scatter_chart uses dimensionFields plus xMeasureField, yMeasureField, and optional weightMeasureField.",
            "- add_image creates a native unbound ImageDashboardItem without invoking a ribbon command. imageAltText is optional; use set_properties for reviewed alignment and size-mode properties. Do not invent or download an image URL.",
            "- add_bound_image uses imageField and optional imageAltTextField. add_geo_point_map, add_bubble_map, and add_pie_map use the exact coordinate and role fields documented in the selected map capability card.",
            "- add_choropleth_map creates and binds a native ChoroplethMapDashboardItem. Set attributeField (or the first dimensionFields entry), measureFields, optional mapArea (a ShapefileArea value), mapAttributeName, mapTooltipAttributeName, and the normal formatting/interactivity fields. Use this instead of guessing a native Insert command.",
            "- add_combo_filter, add_list_filter, and add_tree_filter use dimensionFields. add_date_filter uses the first dimensionFields value. add_range_filter uses the first dimensionFields value as its argument plus measureFields and optional seriesDimensionFields/chartType.",
            "- add_group creates a native DashboardItemGroup and places the existing itemNames into it. It may be empty when the user explicitly wants a container prepared for later steps.",
            "- Choosing typed operations, native commands, or advanced XML is an internal execution decision. Never ask the user which representation to use. If the request is grounded, choose the safest supported path and apply it.",
            "- Represent every requested detail. If no typed operation or live native command covers a detail, use replace_dashboard_xml with the complete current XML edited minimally; never return a partial plan or refuse solely because the typed list lacks a feature.",
            "- Before answer_only for a requested design change, exhaust typed adapters, exact native commands, request_context expansion, and validated complete XML. Use standDownReasonCode `unsafe`, `unsupported_public_api`, `missing_required_detail`, or `contradictory_request` plus a concrete standDownReason. Missing context is never a final stand-down.",
            "- Before any caption-only mutation, compare every grouping or summary stated by the user with the exact live role metadata for that data item. Treat parenthetical text such as 'grouped by X' as an assertion about current state, not as implicit authorization to change grouping. If the live grouping is different, return answer_only with standDownReasonCode `contradictory_request`, explain the exact live value and requested assertion, ask whether to change the grouping or the caption, and do not mutate any caption in that turn. For example, live MonthYear plus a requested assertion/caption of Year is contradictory and must clarify.",
            "- Advanced XML must preserve live data-source names and types, unrelated items, and exact DevExpress element structure. Use serialized item names such as Pie and DefaultId references. Native tab pages use Pages/Page and LayoutTabContainer/LayoutTabPage. Escape XML text and attribute values correctly.",
            "- Knowledge examples are structural guidance only. Never copy their data-source names, fields, or unsupported item types into the live dashboard.",
            "- The host validates and executes the result. Do not claim success yourself. Set voiceCompletion to one brief past-tense sentence that does not repeat the request.")

    End Function


    ''' <summary>
    ''' Returns a second fixed guidance block in three headed sections. The first describes native
    ''' insertion as an Insert command followed by a bind step on the same item name, and which
    ''' field lists, with fallbacks, each native item kind uses for its data roles. The others cover
    ''' filter scopes, persisted selections, parameters, format rules, color schemes and measure
    ''' calculations. Like the operation contract, it takes no input and produces the same text on
    ''' every call.
    ''' </summary>
    Friend Function BuildNativeDataRoleGuidance() As String

        ' The empty-string arguments create the blank lines between sections. A rule, then "",
        ' then a heading join as rule, CR LF, CR LF, heading, so each later ## heading is preceded
        ' by exactly one empty line. The first heading has no blank line before it and the last
        ' rule has no newline after it. Any blank line between this block and the operation
        ' contract must therefore come from whoever joins them.
        Return String.Join(ControlChars.NewLine,
            "## Native DevExpress data-role mapping",
            "- Native insertion is normally two ordered steps: execute_native_command with the exact Insert command and newItemName, then bind_native_item whose itemName is that same newItemName.",
            "- Pivot: rowDimensionFields (or dimensionFields as the fallback rows), columnDimensionFields, and measureFields as values.",
            "- Chart and Pie: the first dimensionFields entry is the argument; seriesDimensionFields are series, or remaining dimensionFields are the fallback series; measureFields are values. Chart also uses chartType.",
            "- Scatter Chart: dimensionFields are point arguments; xMeasureField and yMeasureField are the axes, with the first two measureFields as fallbacks; weightMeasureField is bubble weight, with the third measureFields entry as fallback.",
            "- Grid: dimensionFields become dimension columns and measureFields become summarized measure columns.",
            "- Card and Gauge: measureFields are actual values; targetMeasureFields pair by index as targets; seriesDimensionFields are series, with dimensionFields as fallback.",
            "- Treemap: dimensionFields are hierarchy arguments and measureFields are tile values.",
            "- Choropleth Map: attributeField identifies the shape attribute, with the first dimensionFields entry as fallback; measureFields create value maps; tooltipMeasureFields add tooltip values.",
            "- Geo Point Map: latitudeField and longitudeField are coordinates, with the first two dimensionFields as fallbacks; the first measureFields entry is Value; tooltipDimensionFields and tooltipMeasureFields are optional.",
            "- Bubble Map: latitudeField and longitudeField are coordinates; weightMeasureField and colorMeasureField are bubble roles, with the first two measureFields as fallbacks; tooltip roles are optional.",
            "- Pie Map: latitudeField and longitudeField are coordinates; the first seriesDimensionFields entry is the pie argument; measureFields are slice values; tooltip roles are optional.",
            "- Range Filter: the first dimensionFields entry is the range argument; measureFields are displayed series; seriesDimensionFields optionally split series; chartType controls the series type.",
            "- Bound Image: imageField is the image data/URI field and imageAltTextField is optional alt text, with the first two dimensionFields as fallbacks.",
            "- Combo Box, List Box, and Tree View: dimensionFields are filter dimensions. Date Filter: the first dimensionFields entry is its date dimension.",
            "- Text Box, unbound Image, Group, and Tab Container have no bound data roles; use their native command or the dedicated typed operation. Never bind a container or invent a control type.",
            "",
            "## Filters and persisted interaction state",
            "- set_data_source_filter takes dataSourceName and filterString in source-row field space, before item grouping and aggregation; it affects every item using that source, including items without that field displayed. Use raw dates or GetYear on raw dates here.",
            "- set_item_filter takes itemName and filterString in configured data-item space; the host maps exact fields/IDs and grouped dimensions must be compared in their grouped value type. set_measure_filter takes an exact measure dataItemId and a source-row filterString and changes only that measure. set_visible_data_filter uses item data-item space after aggregation and hides displayed values without changing the other items' source rows. Choose the scope that matches the user request; do not substitute a display filter for source qualification.",
            "- add_hidden_dimension/add_hidden_measure take itemName, existing dataItemFieldName, a new unique dataItemId, and dateTimeGroupInterval/summaryType as relevant. Hidden fields enable item filtering without adding visible roles. remove_hidden_data_item removes only an existing hidden ID.",
            "- upsert_parameter takes parameterName, parameterType (String, Int32, Int64, Decimal, Double, DateTime, Boolean), parameterValueJson, parameterDescription, parameterVisible, parameterAllowNull, parameterAllowMultiselect, and optional parameterLookupValues as invariant strings. Use set_parameter_value for an existing parameter's JSON value, remove_parameter only when requested. These are native dashboard parameters; query execution and source bindings remain unchanged. Use ?parameterName in native expressions.",
            "- set_filter_selection takes itemName and selectionValuesJson as an array of tuples in the ordered master-filter dimensions, with grouped values in their native types. Optional dimensionFields specifies the exact visible dimensions in tuple order (including native Series or Points targeting); selectionValueTypes supplies scalar types for grouped values when needed. Enable the item's native master-filter mode first when needed. clear_filter_selection clears selected tuples. set_range_selection takes a range/date filter itemName, rangeValueType, rangeMinimumJson and rangeMaximumJson, or one existing rangePeriodName. Selections persist as native DashboardState in Dashboard custom properties and are restored by Designer and Viewer when reopened.",
            "",
            "## Native formatting and calculations",
            "- upsert_format_rule takes itemName, stable ruleName, exact dataItemId, optional applyToDataItemId/applyToRow, installed conditionType and conditionProperties (direct scalar propertyPath/value pairs), and optional styleType/styleProperties. Default types are FormatConditionValue and AppearanceSettings. Object-valued condition thresholds use scalar JSON in value, or a JSON object with scalarType and value for typed thresholds such as DateTime; string/enum/color properties use their native string form. These types must belong to native FormatConditionBase/StyleSettingsBase families with public default constructors. remove_format_rule removes the named rule. Complex ranges, gradient stops or other child collections require validated complete native Dashboard XML; do not invent scalar properties for them.",
            "- set_color_scheme_entry takes itemName, color as HTML color, optional measure dataItemId and paired dimensionFields/colorDimensionValues (each value is scalar JSON) referencing existing bound dimensions. It replaces that exact global source/dimension/measure key while preserving unrelated colors. clear_color_scheme clears global entries only when requested.",
            "- configure_measure_calculation takes itemName, exact measure dataItemId, optional installed calculationType and calculationProperties with direct scalar settings, and windowDefinitionMode for the target item's native window definition. Empty calculationType or windowDefinitionMode clears that part. Use exact installed enum values; custom window partitions or complex calculation structures require validated native XML.",
            "- Capability members marked host lifecycle/diagnostic are not callable model operations. Use only listed executable operation names; dedicated_adapter_required does not mean supported by set_properties. Request current native XML for complex structures, preserve unrelated design and existing sources, and apply the complete requested feature through the validated XML path.")

    End Function


End Module
