' Builds DevExpress dashboard configuration objects from string settings by reflection, and uses
' them to add, replace or remove named format rules on a data item and to add or replace dashboard
' color scheme entries. CreateVisualizeNativeConfiguration is the shared converter:
' ApplyVisualizeFormatRule calls it for a rule's condition and, when style properties are given,
' for that condition's style settings. ApplyVisualizeColorEntry builds one color entry keyed by
' the item's data source and member, an optional measure and paired dimension values, then drops
' existing entries with the same keys, using VisualizeColorMeasureKeysMatch, before adding it.
' Option Compare Text makes each = string comparison here case-insensitive, including rule names,
' operation names and data members.
Option Compare Text

Imports DevExpress.DashboardCommon
Imports System.Globalization
Imports System.Reflection
Imports System.Text.Json

Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Shared Function CreateVisualizeNativeConfiguration(typeName As String, family As Type, settings As IEnumerable(Of VisualizeDesignerPropertyMutation)) As Object
        ' The name is prefixed with the namespace, so typeName "X" resolves to
        ' DevExpress.DashboardCommon.X; passing False returns Nothing for an unknown name instead
        ' of throwing.
        Dim configurationType As Type = GetType(DevExpress.DashboardCommon.Dashboard).Assembly.GetType("DevExpress.DashboardCommon." & typeName, False)
        ' The type must be concrete, derive from the requested family and have a parameterless
        ' constructor, since Activator.CreateInstance below uses that constructor.
        If configurationType Is Nothing OrElse configurationType.IsAbstract OrElse Not family.IsAssignableFrom(configurationType) OrElse configurationType.GetConstructor(Type.EmptyTypes) Is Nothing Then
            Throw New InvalidOperationException("The installed native configuration type is unavailable or outside the supported family.")
        End If

        Dim nativeObject As Object = Activator.CreateInstance(configurationType)
        For Each setting As VisualizeDesignerPropertyMutation In settings
            ' The path is looked up as one property name on the created type.
            Dim nativeProperty As PropertyInfo = configurationType.GetProperty(setting.propertyPath, BindingFlags.Public Or BindingFlags.Instance)
            ' Only public, writable, non-indexed properties are accepted.
            If nativeProperty Is Nothing OrElse nativeProperty.SetMethod Is Nothing OrElse Not nativeProperty.SetMethod.IsPublic OrElse nativeProperty.GetIndexParameters().Length <> 0 Then
                Throw New InvalidOperationException("Unknown native scalar configuration property.")
            End If

            ' Unwraps Nullable so that an Integer? property converts its text as Integer.
            Dim propertyType As Type = If(Nullable.GetUnderlyingType(nativeProperty.PropertyType), nativeProperty.PropertyType)
            ' For a nullable property a blank value means null rather than a conversion error.
            If Nullable.GetUnderlyingType(nativeProperty.PropertyType) IsNot Nothing AndAlso String.IsNullOrWhiteSpace(setting.value) Then
                nativeProperty.SetValue(nativeObject, Nothing)
                Continue For
            End If

            Dim value As Object
            If propertyType Is GetType(Object) Then
                ' Object-typed properties take JSON text, because the value must carry its own
                ' type.
                Using document As JsonDocument = JsonDocument.Parse(setting.value)
                    Dim element As JsonElement = document.RootElement
                    ' A JSON object needs "value" and "scalarType" members for a typed conversion;
                    ' null gives Nothing, a number gives Decimal, true or false gives Boolean, and
                    ' anything else is read as a string.
                    value = If(element.ValueKind = JsonValueKind.Object, VisualizeJsonElementValue(element.GetProperty("value"), VisualizeValueType(element.GetProperty("scalarType").GetString()), False), If(element.ValueKind = JsonValueKind.Null, Nothing, If(element.ValueKind = JsonValueKind.Number, CObj(element.GetDecimal()), If(element.ValueKind = JsonValueKind.True OrElse element.ValueKind = JsonValueKind.False, CObj(element.GetBoolean()), element.GetString()))))
                End Using
            ElseIf propertyType.IsEnum Then
                Dim enumNames() As String = System.Enum.GetNames(propertyType)
                ' Text such as "A, B" splits into the trimmed names A and B.
                Dim parsedNames As List(Of String) = setting.value.Split(","c).Select(Function(name) name.Trim()).ToList()
                ' Contains compares ordinally, so names must match the enum's case exactly; more
                ' than one name is allowed only on a Flags enum.
                If Not parsedNames.All(Function(name) enumNames.Contains(name)) OrElse parsedNames.Count > 1 AndAlso Not propertyType.IsDefined(GetType(FlagsAttribute), False) Then
                    Throw New InvalidOperationException($"Native {typeName}.{setting.propertyPath} values: {String.Join(", ", enumNames)}.")
                End If

                ' Runs only after every name has passed the check above.
                value = System.Enum.Parse(propertyType, setting.value, True)
            ElseIf propertyType Is GetType(Color) Then
                ' Accepts HTML color text such as "#FF0000" or a named color.
                value = ColorTranslator.FromHtml(setting.value)
            ElseIf propertyType Is GetType(String) OrElse propertyType.IsPrimitive OrElse propertyType Is GetType(Decimal) OrElse propertyType Is GetType(DateTime) Then
                ' The invariant culture makes "1.5" convert to 1.5 on any machine culture.
                value = Convert.ChangeType(setting.value, propertyType, CultureInfo.InvariantCulture)
            Else
                Throw New InvalidOperationException("Complex native properties require an existing typed adapter or validated dashboard XML.")
            End If

            ' Settings are applied in the order given, so a later setting for the same property
            ' wins.
            nativeProperty.SetValue(nativeObject, value)
        Next

        Return nativeObject
    End Function

    ''' <summary>
    ''' Removes, adds or replaces the rule named by ruleName in the item's format rule collection,
    ''' building the new rule's condition and optional style before touching the collection.
    ''' </summary>
    Private Shared Sub ApplyVisualizeFormatRule(item As DevExpress.DashboardCommon.DataDashboardItem, operation As VisualizeDesignerOperation)
        If String.IsNullOrWhiteSpace(operation.ruleName) Then
            Throw New InvalidOperationException("A stable ruleName is required.")
        End If

        ' The collection is read by reflection, so any item type that has a FormatRules property
        ' is accepted.
        Dim rules As Object = item.GetType().GetProperty("FormatRules")?.GetValue(item)
        If rules Is Nothing Then
            Throw New InvalidOperationException("This native item does not expose format rules.")
        End If

        ' SingleOrDefault throws if two rules share the name, compared case-insensitively.
        Dim existing As Object = DirectCast(rules, IEnumerable).Cast(Of Object)().SingleOrDefault(Function(candidate) CStr(candidate.GetType().GetProperty("Name").GetValue(candidate)) = operation.ruleName)
        ' A remove request removes the rule here and fails when no rule had that name. Otherwise
        ' the old rule stays until its replacement is fully built, so a failing later step leaves
        ' it in place.
        If operation.operation.Trim() = "remove_format_rule" Then
            If existing Is Nothing Then Throw New InvalidOperationException("The format rule does not exist.")
            rules.GetType().GetMethod("Remove", {existing.GetType()}).Invoke(rules, {existing})
            Return
        End If

        ' The rule type is taken from the collection's one-argument Add method, so the created
        ' rule fits that collection.
        Dim add As MethodInfo = rules.GetType().GetMethods().First(Function(method) method.Name = "Add" AndAlso method.GetParameters().Length = 1)
        Dim ruleType As Type = add.GetParameters()(0).ParameterType
        Dim rule As Object = Activator.CreateInstance(ruleType)
        ' The rule requires a data item that exists on this item.
        Dim targetMember As DataItem = FindVisualizeDesignerDataItem(item, operation.dataItemId)
        If targetMember Is Nothing Then Throw New InvalidOperationException("The format rule needs an existing exact data-item ID.")
        ruleType.GetProperty("Name").SetValue(rule, operation.ruleName)
        ruleType.GetProperty("DataItem").SetValue(rule, targetMember)
        If Not String.IsNullOrWhiteSpace(operation.applyToDataItemId) Then
            Dim applyToMember As DataItem = FindVisualizeDesignerDataItem(item, operation.applyToDataItemId)
            ' Fails when the apply-to item is missing or the rule type has no DataItemApplyTo
            ' property.
            If applyToMember Is Nothing OrElse ruleType.GetProperty("DataItemApplyTo") Is Nothing Then Throw New InvalidOperationException("The rule's target data item is unavailable.")
            ruleType.GetProperty("DataItemApplyTo").SetValue(rule, applyToMember)
        End If

        ' Set only on rule types that have an ApplyToRow property.
        If ruleType.GetProperty("ApplyToRow") IsNot Nothing Then ruleType.GetProperty("ApplyToRow").SetValue(rule, operation.applyToRow)
        Dim condition As FormatConditionBase = DirectCast(CreateVisualizeNativeConfiguration(operation.conditionType, GetType(FormatConditionBase), operation.conditionProperties), FormatConditionBase)
        If operation.styleProperties.Count > 0 Then
            Dim styleSettings As PropertyInfo = condition.GetType().GetProperty("StyleSettings")
            ' Style properties need a condition with a single StyleSettings property.
            If styleSettings Is Nothing Then Throw New InvalidOperationException("This format condition has no single style setting; use validated native XML for its ranges or stops.")
            styleSettings.SetValue(condition, CreateVisualizeNativeConfiguration(operation.styleType, GetType(StyleSettingsBase), operation.styleProperties))
        End If

        ' Checked before the rule is stored, so an incomplete condition never reaches the
        ' collection.
        If Not condition.IsValid Then Throw New InvalidOperationException("The native format condition is incomplete.")
        ruleType.GetProperty("Condition").SetValue(rule, condition)
        ' The old rule is removed only here, after the replacement is complete.
        If existing IsNot Nothing Then rules.GetType().GetMethod("Remove", {existing.GetType()}).Invoke(rules, {existing})
        rules.GetType().GetMethods().First(Function(method) method.Name = "Add" AndAlso method.GetParameters().Length = 1).Invoke(rules, {rule})
    End Sub

    ''' <summary>
    ''' Adds one color scheme entry for the item's data source and member, replacing any existing
    ''' entry with the same measure and dimension keys.
    ''' </summary>
    Private Sub ApplyVisualizeColorEntry(dashboard As DevExpress.DashboardCommon.Dashboard, item As DevExpress.DashboardCommon.DataDashboardItem, operation As VisualizeDesignerOperation)
        ' A blank color is rejected here rather than left to the color parser.
        If String.IsNullOrWhiteSpace(operation.color) Then
            Throw New InvalidOperationException("An explicit HTML color is required.")
        End If

        Dim newEntry As New DevExpress.DashboardCommon.ColorSchemeEntry With {
            .DataSource = item.DataSource,
            .DataMember = item.DataMember,
            .ColorDefinition = New DevExpress.DashboardCommon.ColorDefinition(ColorTranslator.FromHtml(operation.color))
        }

        ' With no dataItemId the entry gets no measure key.
        If Not String.IsNullOrWhiteSpace(operation.dataItemId) Then
            Dim colorMeasure As Measure = RequireVisualizeMeasure(item, operation)
            ' Only plain measures can be keyed here; calculations, window definitions and
            ' expressions are refused.
            If colorMeasure.Calculation IsNot Nothing OrElse colorMeasure.WindowDefinition IsNot Nothing OrElse Not String.IsNullOrWhiteSpace(colorMeasure.Expression) Then
                Throw New InvalidOperationException("A color key for a calculation or expression measure requires its complete native definition through validated Dashboard XML.")
            End If

            ' The key carries the measure's data member, summary type and filter, with the
            ' remaining arguments set to Nothing.
            newEntry.MeasureKey = New DevExpress.DashboardCommon.ColorSchemeMeasureKey(New DevExpress.DashboardCommon.MeasureDefinition() {New DevExpress.DashboardCommon.MeasureDefinition(colorMeasure.DataMember, colorMeasure.SummaryType, colorMeasure.FilterString, Nothing, Nothing, Nothing)})
        End If

        ' Each dimension field needs exactly one JSON value at the same index.
        If operation.dimensionFields.Count <> operation.colorDimensionValues.Count Then
            Throw New InvalidOperationException("Color dimension fields and JSON values must be paired.")
        End If

        For index As Integer = 0 To operation.dimensionFields.Count - 1
            Dim colorDimension As Dimension = TryCast(FindVisualizeDesignerDataItem(item, operation.dimensionFields(index)), Dimension)
            If colorDimension Is Nothing Then
                Throw New InvalidOperationException("The color dimension must be bound on the item.")
            End If

            Dim fieldType As Type = ResolveVisualizeDesignerDataSourceSchema(dashboard, item.DataSource.Name).Fields(colorDimension.DataMember)
            ' Year-grouped dates are keyed by an integer year such as 2020, not a date.
            If fieldType Is GetType(Date) AndAlso colorDimension.DateTimeGroupInterval = DateTimeGroupInterval.Year Then
                fieldType = GetType(Integer)
            End If

            ' The interval choice uses the unadjusted schema type, so a year-grouped date still
            ' gets a DateTime interval definition.
            Dim definition As DimensionDefinition = If(ResolveVisualizeDesignerDataSourceSchema(dashboard, item.DataSource.Name).Fields(colorDimension.DataMember) Is GetType(DateTime), New DimensionDefinition(colorDimension.DataMember, colorDimension.DateTimeGroupInterval), New DimensionDefinition(colorDimension.DataMember, colorDimension.TextGroupInterval))

            ' The JSON value is converted to the field type chosen above.
            newEntry.DimensionKeys.Add(New DevExpress.DashboardCommon.ColorSchemeDimensionKey(definition, VisualizeJsonValue(operation.colorDimensionValues(index), fieldType, False)))
        Next

        ' Iterates a copy, so removing entries does not disturb the loop.
        For Each existingEntry As DevExpress.DashboardCommon.ColorSchemeEntry In dashboard.ColorScheme.ToList()
            ' Data sources must be the same object; dimension keys must match pairwise in order on
            ' member, both intervals and value.
            If existingEntry.DataSource Is newEntry.DataSource AndAlso existingEntry.DataMember = newEntry.DataMember AndAlso VisualizeColorMeasureKeysMatch(existingEntry.MeasureKey, newEntry.MeasureKey) AndAlso existingEntry.DimensionKeys.Count = newEntry.DimensionKeys.Count AndAlso existingEntry.DimensionKeys.Zip(newEntry.DimensionKeys, Function(left, right) left.DimensionDefinition.DataMember = right.DimensionDefinition.DataMember AndAlso left.DimensionDefinition.DateTimeGroupInterval = right.DimensionDefinition.DateTimeGroupInterval AndAlso left.DimensionDefinition.TextGroupInterval = right.DimensionDefinition.TextGroupInterval AndAlso Object.Equals(left.Value, right.Value)).All(Function(value) value) Then
                dashboard.ColorScheme.Remove(existingEntry)
            End If
        Next

        dashboard.ColorScheme.Add(newEntry)
    End Sub

    ''' <summary>
    ''' Two null keys match and a null key never matches a non-null one.
    ''' </summary>
    Private Shared Function VisualizeColorMeasureKeysMatch(left As DevExpress.DashboardCommon.ColorSchemeMeasureKey, right As DevExpress.DashboardCommon.ColorSchemeMeasureKey) As Boolean
        If left Is Nothing OrElse right Is Nothing Then Return left Is right
        ' Definitions match pairwise in order on member, summary type, and filter and expression,
        ' with null treated as empty; any calculation or window definition makes the keys unequal.
        Return left.MeasureDefinitions.Count = right.MeasureDefinitions.Count AndAlso left.MeasureDefinitions.Zip(right.MeasureDefinitions, Function(first, second) first.DataMember = second.DataMember AndAlso first.SummaryType = second.SummaryType AndAlso (If(first.FilterString, "") = If(second.FilterString, "")) AndAlso (If(first.Expression, "") = If(second.Expression, "")) AndAlso first.Calculation Is Nothing AndAlso second.Calculation Is Nothing AndAlso first.WindowDefinition Is Nothing AndAlso second.WindowDefinition Is Nothing).All(Function(value) value)
    End Function

End Class
