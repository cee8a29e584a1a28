' Option Compare Text makes every String "=" and "<>" in this file case-insensitive, and the code
' relies on it. The file applies named designer operations to a DevExpress Dashboard.
' ApplyExtendedVisualizeOperation first handles the operations that act on the whole dashboard
' (data source filter, parameters, color scheme), then resolves a data item for the rest.
' Parameter and selection operations keep a DashboardState, serialized as XML in the dashboard's
' custom property under BridgitInitialStateKey; every change reads it, edits it and writes it
' back. The SetInitialDashboardState handler and RestoreVisualizeInitialState feed that stored
' state to the designer. JSON text from operations becomes typed CLR values through
' VisualizeValueType and VisualizeJsonElementValue.
Option Compare Text

Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports CoreWCF
Imports CoreWCF.Description
Imports DevExpress.DashboardCommon
Imports DevExpress.DashboardCommon.Native
Imports DevExpress.DashboardWin
Imports DevExpress.Data.Filtering
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraWaitForm
Imports Microsoft.AspNetCore.Components.WebView.WindowsForms
Imports Microsoft.Identity.Client
Imports Newtonsoft.Json
Imports System.Data
Imports System.Text.Json
Imports System.Text.RegularExpressions

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Dispatches in two passes. The first Select handles the operations that need no dashboard
    ''' item and returns. Any other name needs an existing data item, so an unknown name throws when
    ''' itemName does not resolve, and does nothing when it does.
    ''' </summary>
    Private Sub ApplyExtendedVisualizeOperation(dashboard As Dashboard, operation As VisualizeDesignerOperation)
        Select Case operation.operation.Trim().ToLowerInvariant()
            Case "set_data_source_filter"
                ' SingleOrDefault throws if two object data sources have names that differ only in
                ' case.
                Dim objectDataSource = dashboard.DataSources.OfType(Of DashboardObjectDataSource)().SingleOrDefault(Function(source) String.Equals(source.Name, operation.dataSourceName, StringComparison.OrdinalIgnoreCase))
                If objectDataSource Is Nothing Then Throw New InvalidOperationException("An existing object data source is required.")
                ' The parse only validates: its result is discarded, and a malformed expression
                ' throws before Filter is assigned, so the source keeps its old filter. A blank
                ' filter skips validation and is assigned as given.
                If Not String.IsNullOrWhiteSpace(operation.filterString) Then CriteriaOperator.Parse(operation.filterString)
                objectDataSource.Filter = operation.filterString
                Return
            Case "upsert_parameter", "remove_parameter", "set_parameter_value"
                ApplyVisualizeParameter(dashboard, operation)
                Return
            Case "clear_color_scheme"
                dashboard.ColorScheme.Clear()
                Return
        End Select
        ' An item that exists but is not a DataDashboardItem also yields Nothing and is rejected
        ' here.
        Dim item = TryCast(FindVisualizeDesignerDashboardItem(dashboard, operation.itemName), DataDashboardItem)
        If item Is Nothing Then Throw New InvalidOperationException("An existing data dashboard item is required.")
        Select Case operation.operation.Trim().ToLowerInvariant()
            Case "add_hidden_dimension", "add_hidden_measure"
                Dim schema = ResolveVisualizeDesignerDataSourceSchema(dashboard, item.DataSource.Name)
                Dim hiddenField = operation.dataItemFieldName
                If String.IsNullOrWhiteSpace(hiddenField) OrElse Not schema.Fields.ContainsKey(hiddenField) Then Throw New InvalidOperationException("The hidden field must exist in the bound schema.")
                ' The new ID must be non-blank and must not match, ignoring case, any data item
                ' already enumerated for this item.
                If String.IsNullOrWhiteSpace(operation.dataItemId) OrElse EnumerateVisualizeDesignerDataItems(item).Any(Function(candidate) String.Equals(candidate.UniqueId, operation.dataItemId, StringComparison.OrdinalIgnoreCase)) Then Throw New InvalidOperationException("Supply a new, unique dataItemId for the hidden field.")
                If operation.operation.Trim().ToLowerInvariant() = "add_hidden_dimension" Then
                    Dim newDimension = CreateVisualizeDesignerDimension(schema, hiddenField)
                    newDimension.UniqueId = operation.dataItemId
                    ' Enum.Parse ignores case, so "year" gives DateTimeGroupInterval.Year. A bad
                    ' name throws before the dimension is added, which leaves the item unchanged.
                    If Not String.IsNullOrWhiteSpace(operation.dateTimeGroupInterval) Then newDimension.DateTimeGroupInterval = CType([Enum].Parse(GetType(DateTimeGroupInterval), operation.dateTimeGroupInterval, True), DateTimeGroupInterval)
                    item.HiddenDimensions.Add(newDimension)
                Else
                    ' Enum.Parse also throws if summaryType is missing or unknown. Only Sum and
                    ' Average are checked for numeric fields; other summaries such as Count accept
                    ' any field type.
                    Dim summaryKind = CType([Enum].Parse(GetType(SummaryType), operation.summaryType, True), SummaryType)
                    If summaryKind = SummaryType.Sum OrElse summaryKind = SummaryType.Average Then
                        If Not IsNumericFieldType(schema.Fields(hiddenField)) Then Throw New InvalidOperationException("A sum or average hidden measure requires a numeric field.")
                    End If
                    Dim hiddenMeasure = New Measure(hiddenField, summaryKind) With {.UniqueId = operation.dataItemId}
                    item.HiddenMeasures.Add(hiddenMeasure)
                End If
                Return
            Case "remove_hidden_data_item"
                ' Only items held in HiddenDimensions or HiddenMeasures are removed. A visible
                ' data item with this ID falls through to the exception.
                Dim hidden = FindVisualizeDesignerDataItem(item, operation.dataItemId)
                If TypeOf hidden Is Dimension AndAlso item.HiddenDimensions.Contains(CType(hidden, Dimension)) Then
                    item.HiddenDimensions.Remove(CType(hidden, Dimension))
                ElseIf TypeOf hidden Is Measure AndAlso item.HiddenMeasures.Contains(CType(hidden, Measure)) Then
                    item.HiddenMeasures.Remove(CType(hidden, Measure))
                Else
                    Throw New InvalidOperationException("The requested ID is not a hidden data item.")
                End If
            Case "set_measure_filter"
                If Not String.IsNullOrWhiteSpace(operation.filterString) Then CriteriaOperator.Parse(operation.filterString)
                ' The filter is validated the same way as the data source filter before it is
                ' stored on the measure.
                RequireVisualizeMeasure(item, operation).FilterString = operation.filterString
            Case "set_visible_data_filter"
                item.VisibleDataFilterString = NormalizeVisualizeDesignerItemFilter(item, operation)
            Case "set_filter_selection", "clear_filter_selection", "set_range_selection"
                ApplyVisualizeInitialSelection(dashboard, item, operation)
            Case "upsert_format_rule", "remove_format_rule"
                ApplyVisualizeFormatRule(item, operation)
            Case "set_color_scheme_entry"
                ApplyVisualizeColorEntry(dashboard, item, operation)
            Case "configure_measure_calculation"
                Dim targetMeasure = RequireVisualizeMeasure(item, operation)
                ' Calculation and window definition are set independently; a blank value clears
                ' that part.
                If String.IsNullOrWhiteSpace(operation.calculationType) Then
                    targetMeasure.Calculation = Nothing
                Else
                    targetMeasure.Calculation = CType(CreateVisualizeNativeConfiguration(operation.calculationType, GetType(MeasureCalculation), operation.calculationProperties), MeasureCalculation)
                End If
                If String.IsNullOrWhiteSpace(operation.windowDefinitionMode) Then
                    targetMeasure.WindowDefinition = Nothing
                Else
                    ' The window definition type name comes from the item's type name, for example
                    ' GridDashboardItem becomes GridWindowDefinition. It is configured with a
                    ' single DefinitionMode mutation.
                    targetMeasure.WindowDefinition = CType(CreateVisualizeNativeConfiguration(item.[GetType]().Name.Replace("DashboardItem", "WindowDefinition"), GetType(MeasureCalculationWindowDefinition), New List(Of VisualizeDesignerPropertyMutation)() From {
                        New VisualizeDesignerPropertyMutation() With {
                            .propertyPath = "DefinitionMode",
                            .value = operation.windowDefinitionMode
                        }
                    }), MeasureCalculationWindowDefinition)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Accepts the data item ID, or the field name when the ID is blank, and throws unless the
    ''' match is a Measure.
    ''' </summary>
    Private Shared Function RequireVisualizeMeasure(item As DataDashboardItem, operation As VisualizeDesignerOperation) As Measure
        Dim foundMeasure = TryCast(FindVisualizeDesignerDataItem(item, If(String.IsNullOrWhiteSpace(operation.dataItemId), operation.dataItemFieldName, operation.dataItemId)), Measure)
        If foundMeasure Is Nothing Then Throw New InvalidOperationException("Supply an exact existing measure ID.")
        Return foundMeasure
    End Function

    ''' <summary>
    ''' Maps an operation's type name to a CLR type. A "System." prefix is stripped and case
    ''' ignored, so "System.Int32" becomes "int32" and then Integer. Nothing maps through "" and
    ''' throws.
    ''' </summary>
    Private Shared Function VisualizeValueType(name As String) As Type
        Select Case If(name, "").Replace("System.", "").ToLowerInvariant()
            Case "string"
                Return GetType(String)
            Case "integer", "int32"
                Return GetType(Integer)
            Case "int64"
                Return GetType(Long)
            Case "decimal"
                Return GetType(Decimal)
            Case "double", "float"
                Return GetType(Double)
            Case "datetime"
                Return GetType(Date)
            Case "boolean"
                Return GetType(Boolean)
            Case Else
                Throw New InvalidOperationException("Unsupported scalar value type.")
        End Select
    End Function

    ''' <summary>
    ''' The JsonDocument is disposed after conversion. This is safe because the returned values are
    ''' plain CLR objects, not JsonElements.
    ''' </summary>
    Private Shared Function VisualizeJsonValue(value As String, valueType As Type, Optional allowArray As Boolean = False) As Object
        Using doc = JsonDocument.Parse(value)
            Return VisualizeJsonElementValue(doc.RootElement, valueType, allowArray)
        End Using
    End Function

    Private Shared Function VisualizeJsonElementValue(element As JsonElement, valueType As Type, allowArray As Boolean) As Object
        ' A JSON null becomes Nothing for any target type, so callers must check nullability
        ' themselves.
        If element.ValueKind = JsonValueKind.Null Then Return Nothing
        If element.ValueKind = JsonValueKind.Array Then
            If Not allowArray Then Throw New InvalidOperationException("An array is not valid for this scalar value.")
            ' Only one level of array is accepted: elements are converted with allowArray False,
            ' so a nested array throws. The result is an Object array.
            Return element.EnumerateArray().Select(Function(item) VisualizeJsonElementValue(item, valueType, False)).ToArray()
        End If
        ' Strings use their unescaped text and other kinds use raw JSON, so 42 gives "42", which
        ' converts to Integer 42, and true gives "true" for Boolean. An object's raw text fails
        ' conversion.
        Dim raw = If(element.ValueKind = JsonValueKind.String, element.GetString(), element.GetRawText())
        If valueType Is GetType(Date) Then
            ' RoundtripKind keeps the offset or UTC designator of an ISO 8601 string in the
            ' resulting Date's Kind.
            Return Date.Parse(raw, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        End If
        Return Convert.ChangeType(raw, valueType, CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub ApplyVisualizeParameter(dashboard As Dashboard, operation As VisualizeDesignerOperation)
        If String.IsNullOrWhiteSpace(operation.parameterName) Then Throw New InvalidOperationException("parameterName is required.")
        Dim parameter = dashboard.Parameters.SingleOrDefault(Function(item) String.Equals(item.Name, operation.parameterName, StringComparison.OrdinalIgnoreCase))
        ' These comparisons trim but do not lower-case; Option Compare Text keeps them
        ' case-insensitive, matching the caller's dispatch.
        If operation.operation.Trim() = "remove_parameter" Then
            If parameter Is Nothing Then Throw New InvalidOperationException("The parameter does not exist.")
            dashboard.Parameters.Remove(parameter)
        ElseIf operation.operation.Trim() = "set_parameter_value" Then
            If parameter Is Nothing Then Throw New InvalidOperationException("The parameter does not exist.")
            ' The value is converted to the parameter's current Type, and an array is accepted
            ' only when the parameter allows multiselect.
            parameter.Value = VisualizeJsonValue(operation.parameterValueJson, parameter.Type, parameter.AllowMultiselect)
        Else
            Dim valueType = VisualizeValueType(operation.parameterType)
            Dim value = VisualizeJsonValue(operation.parameterValueJson, valueType, operation.parameterAllowMultiselect)
            ' The value is validated before anything is created, so a failed upsert leaves
            ' Parameters unchanged.
            If value Is Nothing AndAlso Not operation.parameterAllowNull Then Throw New InvalidOperationException("A nonnullable parameter needs a value.")
            ' A new parameter is created and added; then the same property block runs for new and
            ' existing parameters alike. An upsert therefore overwrites every setting, including
            ' Visible and Description.
            If parameter Is Nothing Then
                parameter = New DashboardParameter(operation.parameterName, valueType, value)
                dashboard.Parameters.Add(parameter)
            End If
            ' Type is assigned before Value, so the stored value matches the declared type.
            parameter.Type = valueType
            parameter.AllowNull = operation.parameterAllowNull
            parameter.AllowMultiselect = operation.parameterAllowMultiselect
            parameter.Value = value
            parameter.Visible = operation.parameterVisible
            parameter.Description = operation.parameterDescription
            ' An empty lookup list removes any lookup settings; otherwise the values become a
            ' static list.
            parameter.LookUpSettings = If(operation.parameterLookupValues.Count = 0, Nothing, New StaticListLookUpSettings() With {
                .Values = operation.parameterLookupValues.ToArray()
            })
        End If
        ' Any saved initial value for this parameter is dropped for all three operations, so stale
        ' stored state cannot override the new definition or a removed parameter.
        Dim state = ReadVisualizeInitialState(dashboard)
        state.Parameters.RemoveAll(Function(item) String.Equals(item.ParameterName, operation.parameterName, StringComparison.OrdinalIgnoreCase))
        WriteVisualizeInitialState(dashboard, state)
    End Sub

    ''' <summary>
    ''' A missing or blank property yields an empty DashboardState; malformed XML throws from
    ''' XDocument.Parse.
    ''' </summary>
    Friend Shared Function ReadVisualizeInitialState(dashboard As Dashboard) As DashboardState
        Dim state = New DashboardState()
        Dim stateXml = dashboard.CustomProperties.GetValue(BridgitInitialStateKey)
        If Not String.IsNullOrWhiteSpace(stateXml) Then state.LoadFromXml(XDocument.Parse(stateXml))
        Return state
    End Function

    Private Shared Sub WriteVisualizeInitialState(dashboard As Dashboard, state As DashboardState)
        ' DisableFormatting stores compact XML without indentation.
        dashboard.CustomProperties.SetValue(BridgitInitialStateKey, state.SaveToXml().ToString(Xml.Linq.SaveOptions.DisableFormatting), False)
    End Sub

    ''' <summary>
    ''' Records a master-filter or range selection in the stored initial state, not in the live
    ''' designer view.
    ''' </summary>
    Private Sub ApplyVisualizeInitialSelection(dashboard As Dashboard, item As DataDashboardItem, operation As VisualizeDesignerOperation)
        Dim state = ReadVisualizeInitialState(dashboard)
        ' The item's state entry is matched by ComponentName, ignoring case, and created when
        ' absent.
        Dim itemState = state.Items.SingleOrDefault(Function(current) String.Equals(current.ComponentName, item.ComponentName, StringComparison.OrdinalIgnoreCase))
        If itemState Is Nothing Then
            itemState = New DashboardItemState(item.ComponentName)
            state.Items.Add(itemState)
        End If
        ' With Option Compare Text this comparison ignores case.
        If operation.operation = "set_range_selection" Then
            If TypeOf item IsNot RangeFilterDashboardItem AndAlso TypeOf item IsNot DateFilterDashboardItem Then Throw New InvalidOperationException("Range selection requires a native range or date filter item.")
            ' A named period takes precedence; the explicit bounds are read only when no period
            ' name is given.
            If Not String.IsNullOrWhiteSpace(operation.rangePeriodName) Then
                itemState.RangeFilterState = New RangeFilterState(operation.rangePeriodName)
            Else
                Dim valueType = VisualizeValueType(operation.rangeValueType)
                Dim min = VisualizeJsonValue(operation.rangeMinimumJson, valueType)
                Dim max = VisualizeJsonValue(operation.rangeMaximumJson, valueType)
                ' Equal bounds are allowed. A minimum of 10 with a maximum of 5 throws, as does a
                ' null bound or one whose type is not IComparable.
                If min Is Nothing OrElse max Is Nothing OrElse DirectCast(min, IComparable).CompareTo(max) > 0 Then Throw New InvalidOperationException("A range requires ordered, nonnull bounds.")
                itemState.RangeFilterState = New RangeFilterState(New RangeFilterSelection(min, max))
            End If
        Else
            ' Setting starts from an empty list, so a new selection replaces the old one rather
            ' than adding to it. Clearing sets the list to Nothing.
            itemState.MasterFilterValues = New List(Of Object())()
            If operation.operation = "clear_filter_selection" Then itemState.MasterFilterValues = Nothing
            If operation.operation <> "clear_filter_selection" Then
                ' Reflection is used because InteractivityOptions is not read through
                ' DataDashboardItem. If either property is missing, the mode is Nothing and the
                ' check is skipped.
                Dim interactivity = item.[GetType]().GetProperty("InteractivityOptions")?.GetValue(item)
                Dim masterFilterMode = interactivity?.[GetType]().GetProperty("MasterFilterMode")?.GetValue(interactivity)
                If masterFilterMode IsNot Nothing AndAlso masterFilterMode.ToString() = "None" Then Throw New InvalidOperationException("Enable this item's native master-filter mode before selecting values.")
                Dim dimensions As New List(Of Dimension)()
                ' Explicit fields set the tuple order. Each must resolve to a Dimension that is
                ' not hidden.
                If operation.dimensionFields.Count > 0 Then
                    For Each fieldName In operation.dimensionFields
                        Dim selectedDimension = TryCast(FindVisualizeDesignerDataItem(item, fieldName), Dimension)
                        If selectedDimension Is Nothing OrElse item.HiddenDimensions.Contains(selectedDimension) Then Throw New InvalidOperationException("Selection dimensions must be existing visible native dimensions in master-filter tuple order.")
                        dimensions.Add(selectedDimension)
                    Next
                ElseIf TypeOf item Is GridDashboardItem Then
                    ' Grid items use their dimension columns in column order.
                    dimensions.AddRange(DirectCast(item, GridDashboardItem).Columns.OfType(Of GridDimensionColumn)().Select(Function(column) column.Dimension))
                Else
                    ' Other item types are probed in this order, stopping at the first property
                    ' that yields any Dimension. For example, an item exposing both Arguments and
                    ' SeriesDimensions uses only Arguments.
                    Dim dimensionProperty As String() = {"FilterDimensions",
"Arguments",
"Dimensions",
"SeriesDimensions"}
                    For Each propertyName In dimensionProperty
                        Dim value = TryCast(item.[GetType]().GetProperty(propertyName)?.GetValue(item), System.Collections.IEnumerable)
                        If value IsNot Nothing Then
                            dimensions.AddRange(value.Cast(Of Object)().OfType(Of Dimension)())
                            If dimensions.Count > 0 Then Exit For
                        End If
                    Next
                End If
                If dimensions.Count = 0 Then Throw New InvalidOperationException("A master-filter selection needs bound dimensions.")
                ' selectionValueTypes is either empty or gives one type per dimension, in the same
                ' order.
                If operation.selectionValueTypes.Count <> 0 AndAlso operation.selectionValueTypes.Count <> dimensions.Count Then Throw New InvalidOperationException("selectionValueTypes must match the ordered master-filter dimensions.")
                Using doc = JsonDocument.Parse(operation.selectionValuesJson)
                    Dim values = doc.RootElement
                    If values.ValueKind <> JsonValueKind.Array Then Throw New InvalidOperationException("selectionValuesJson must be an array of value tuples.")
                    For Each selectionTuple In doc.RootElement.EnumerateArray()
                        ' Each tuple holds one value per dimension. With two dimensions,
                        ' [["A",2020],["B",2021]] selects two rows.
                        If selectionTuple.ValueKind <> JsonValueKind.Array OrElse selectionTuple.GetArrayLength() <> dimensions.Count Then Throw New InvalidOperationException("Each selection tuple must match the ordered master-filter dimensions.")
                        Dim masterFilterValue = New List(Of Object)()
                        For index = 0 To dimensions.Count - 1
                            ' Each value's type defaults to the schema type of its dimension's
                            ' DataMember. The schema is resolved again for every value.
                            Dim valueType = ResolveVisualizeDesignerDataSourceSchema(dashboard, item.DataSource.Name).Fields(dimensions(index).DataMember)
                            ' Dates grouped by Year are selected by year number, so a value of
                            ' 2021 converts to Integer.
                            If valueType Is GetType(Date) AndAlso dimensions(index).DateTimeGroupInterval = DateTimeGroupInterval.Year Then valueType = GetType(Integer)
                            ' An explicit type overrides the schema-derived one, including the
                            ' Year adjustment above.
                            If operation.selectionValueTypes.Count > 0 Then valueType = VisualizeValueType(operation.selectionValueTypes(index))
                            If valueType Is Nothing Then Throw New InvalidOperationException("The selection field type is unavailable.")
                            masterFilterValue.Add(VisualizeJsonElementValue(selectionTuple(index), valueType, False))
                        Next
                        itemState.MasterFilterValues.Add(masterFilterValue.ToArray())
                    Next
                End Using
            End If
        End If
        ' The state is written back on every path, including a clear.
        WriteVisualizeInitialState(dashboard, state)
    End Sub

    ''' <summary>
    ''' Pushes the stored state into the live designer; does nothing when no dashboard is loaded.
    ''' </summary>
    Private Sub RestoreVisualizeInitialState()
        If DashboardDesigner1?.Dashboard IsNot Nothing Then DashboardDesigner1.SetDashboardState(ReadVisualizeInitialState(DashboardDesigner1.Dashboard))
    End Sub

    ''' <summary>
    ''' Returns True for the six operation names whose handlers rewrite the stored initial state.
    ''' The name is trimmed, case is ignored, and Nothing is treated as "".
    ''' </summary>
    Private Shared Function VisualizeOperationChangesInitialState(operation As VisualizeDesignerOperation) As Boolean
        Return {"set_filter_selection",
"clear_filter_selection",
"set_range_selection",
"upsert_parameter",
"set_parameter_value",
"remove_parameter"}.Contains(If(operation.operation, "").Trim(), StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' InitialState is replaced only when a stored state exists, so dashboards without the property
    ''' keep the designer's default initial state.
    ''' </summary>
    Private Sub VisualizeBridgitInitialState(ByVal sender As Object, ByVal e As DevExpress.DashboardWin.SetInitialDashboardStateEventArgs) Handles DashboardDesigner1.SetInitialDashboardState
        If Not String.IsNullOrWhiteSpace(e.Dashboard.CustomProperties.GetValue(BridgitInitialStateKey)) Then e.InitialState = ReadVisualizeInitialState(e.Dashboard)
    End Sub
End Class
