''' <summary>
''' Holds the parameters of one designer operation as a flat, mutable record, with one
''' auto-implemented property per possible argument and no behaviour of its own. Every property
''' starts with a default, so a freshly constructed instance is usable even if only a few members
''' are set. Text members default to an empty string unless a specific default is given. Each list
''' member is created as its own empty list per instance, and nullable numbers and flags start as
''' Nothing. Members ending in Json carry JSON text rather than parsed values.
''' </summary>
Public Class VisualizeDesignerOperation
    Public Property capabilityId As String = ""
    Public Property operation As String = ""
    Public Property itemName As String = ""
    Public Property title As String = ""
    Public Property dataSourceName As String = ""
    ''' <summary>
    ''' Each list property gets a separate new List per instance, so items added on one operation
    ''' never appear on another. Because the setter is public, a caller can still replace a list
    ''' with Nothing, and the initializer will not restore it.
    ''' </summary>
    Public Property dimensionFields As New List(Of String)()
    Public Property measureFields As New List(Of String)()
    Public Property rowDimensionFields As New List(Of String)()
    Public Property columnDimensionFields As New List(Of String)()
    Public Property seriesDimensionFields As New List(Of String)()
    Public Property tooltipDimensionFields As New List(Of String)()
    Public Property tooltipMeasureFields As New List(Of String)()
    Public Property targetMeasureFields As New List(Of String)()
    Public Property latitudeField As String = ""
    Public Property longitudeField As String = ""
    Public Property attributeField As String = ""
    Public Property imageField As String = ""
    Public Property imageAltTextField As String = ""
    Public Property imageAltText As String = ""
    Public Property mapArea As String = ""
    Public Property mapAttributeName As String = ""
    Public Property mapTooltipAttributeName As String = ""
    Public Property xMeasureField As String = ""
    Public Property yMeasureField As String = ""
    Public Property weightMeasureField As String = ""
    Public Property colorMeasureField As String = ""
    ''' <summary>
    ''' These three defaults ("Sum", "Bar" and "CircularFull") are the values an operation carries
    ''' when the caller leaves them unset, unlike most text members, which start empty.
    ''' </summary>
    Public Property summaryType As String = "Sum"
    Public Property chartType As String = "Bar"
    Public Property gaugeViewType As String = "CircularFull"
    Public Property text As String = ""
    Public Property showCaption As Boolean = True
    ''' <summary>
    ''' Defaults to False, while the mode text below defaults to "Single" whether or not the flag is
    ''' set.
    ''' </summary>
    Public Property masterFilter As Boolean
    Public Property masterFilterMode As String = "Single"
    Public Property itemNames As New List(Of String)()
    Public Property tabNames As New List(Of String)()
    Public Property containerItemName As String = ""
    Public Property tabName As String = ""
    ''' <summary>
    ''' Nullable, so Nothing can be told apart from an explicit index of 0.
    ''' </summary>
    Public Property tabIndex As Integer?
    Public Property createNewTab As Boolean
    Public Property nativeCommandName As String = ""
    Public Property targetItemName As String = ""
    Public Property newItemName As String = ""
    Public Property nativeCommandValue As String = ""
    Public Property nativeCheckState As String = ""
    Public Property relativeItemName As String = ""
    Public Property position As String = ""
    ''' <summary>
    ''' Starts at 50 rather than 0, so an unset weight is never zero.
    ''' </summary>
    Public Property weight As Double = 50
    Public Property labelContentType As String = ""
    Public Property tooltipContentType As String = ""
    Public Property labelPosition As String = ""
    Public Property numericFormatType As String = ""
    Public Property numericUnit As String = ""
    ''' <summary>
    ''' Both are nullable. Nothing means no value was supplied, which is distinct from a precision
    ''' of 0 or a separator flag of False.
    ''' </summary>
    Public Property precision As Integer?
    Public Property includeGroupSeparator As Boolean?
    Public Property dataItemId As String = ""
    Public Property dataItemFieldName As String = ""
    Public Property dataItemSummaryType As String = ""
    Public Property dateTimeGroupInterval As String = ""
    Public Property filterString As String = ""
    Public Property parameterName As String = ""
    Public Property parameterType As String = "String"
    ''' <summary>
    ''' Holds JSON text. The default is the four-character literal null, not an empty string or
    ''' Nothing, so the value is valid JSON even when unset.
    ''' </summary>
    Public Property parameterValueJson As String = "null"
    Public Property parameterDescription As String = ""
    Public Property parameterVisible As Boolean = True
    Public Property parameterAllowNull As Boolean
    Public Property parameterAllowMultiselect As Boolean
    Public Property parameterLookupValues As New List(Of String)()
    ''' <summary>
    ''' The default "[]" is the JSON text of an empty array. The value types are kept in a separate
    ''' list alongside it.
    ''' </summary>
    Public Property selectionValuesJson As String = "[]"
    Public Property selectionValueTypes As New List(Of String)()
    ''' <summary>
    ''' Both bounds default to the JSON literal null, and the value type defaults to "DateTime".
    ''' </summary>
    Public Property rangeMinimumJson As String = "null"
    Public Property rangeMaximumJson As String = "null"
    Public Property rangeValueType As String = "DateTime"
    Public Property rangePeriodName As String = ""
    Public Property ruleName As String = ""
    Public Property conditionType As String = "FormatConditionValue"
    ''' <summary>
    ''' Condition, style, calculation and general settings are each held as their own list of
    ''' VisualizeDesignerPropertyMutation items. Each list starts empty.
    ''' </summary>
    Public Property conditionProperties As New List(Of VisualizeDesignerPropertyMutation)()
    Public Property styleType As String = "AppearanceSettings"
    Public Property styleProperties As New List(Of VisualizeDesignerPropertyMutation)()
    Public Property applyToDataItemId As String = ""
    Public Property applyToRow As Boolean
    Public Property color As String = ""
    Public Property colorDimensionValues As New List(Of String)()
    Public Property windowDefinitionMode As String = ""
    Public Property calculationType As String = ""
    Public Property calculationProperties As New List(Of VisualizeDesignerPropertyMutation)()
    Public Property calculatedFieldName As String = ""
    Public Property calculatedFieldExpression As String = ""
    Public Property calculatedFieldType As String = "Decimal"
    Public Property calculatedFieldDataMember As String = ""
    ''' <summary>
    ''' Nullable, so an absent count is Nothing rather than 0. The mode defaults to "Top".
    ''' </summary>
    Public Property topNCount As Integer?
    Public Property topNMeasureId As String = ""
    Public Property topNMeasureField As String = ""
    Public Property topNMode As String = "Top"
    Public Property showOthers As Boolean
    Public Property gridColumns As New List(Of VisualizeDesignerGridColumnSetting)()
    Public Property columnOrderDataItemIds As New List(Of String)()
    Public Property cardLayoutTemplate As String = ""
    Public Property layoutWeights As New List(Of VisualizeDesignerLayoutWeight)()
    Public Property seriesMeasureField As String = ""
    Public Property seriesSummaryType As String = "Sum"
    Public Property seriesType As String = "Bar"
    Public Property seriesName As String = ""
    Public Property paneName As String = ""
    ''' <summary>
    ''' Nullable like tabIndex, so pane 0 can be told apart from no pane given.
    ''' </summary>
    Public Property paneIndex As Integer?
    Public Property plotOnSecondaryAxis As Boolean
    Public Property primaryYAxisTitle As String = ""
    Public Property secondaryYAxisTitle As String = ""
    ''' <summary>
    ''' Nullable flags have three states: Nothing (not specified), True and False.
    ''' </summary>
    Public Property primaryYAxisTitleVisible As Boolean?
    Public Property secondaryYAxisTitleVisible As Boolean?
    ''' <summary>
    ''' Starts empty per instance, like every other list member.
    ''' </summary>
    Public Property properties As New List(Of VisualizeDesignerPropertyMutation)()
End Class
