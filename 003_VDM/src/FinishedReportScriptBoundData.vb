' Holds serializable binding state for report scripts and describes and applies native chart
' series styling. Subreport entries nest a complete binding state. A lazily built, process-wide
' cache probes every series view type once. Describe then groups identical presentation property
' sets and serializes everything as JSON text. DescribeAppearance reads a series' color, thickness
' and moving averages in the same shape that StyleSeries accepts, so blank color and zero
' thickness mean "keep the native default" in both directions. With Option Compare Text, Select
' Case string matching is case-insensitive, but the dictionaries and StringComparer.Ordinal
' lookups stay case-sensitive.
Option Compare Text

Imports System.ComponentModel
Imports DevExpress.XtraCharts
Imports System.Globalization
Imports System.Text.Json

Class FinishedReportScriptBindingState
    Public Property RootId As String = ""
    ''' <summary>
    ''' Keys use the default string comparer, so lookups are case-sensitive whatever Option Compare
    ''' says.
    ''' </summary>
    Public Property Data As New Dictionary(Of String, FinishedReportScriptDataState)
    Public Property Sources As New Dictionary(Of String, String)
    Public Property LegacySources As New Dictionary(Of String, String)
    Public Property DataMembers As New Dictionary(Of String, String)
    ''' <summary>
    ''' Each subreport carries its own layout bytes and a full FinishedReportScriptBindingState, so
    ''' the structure can nest to any depth.
    ''' </summary>
    Public Property Subreports As New Dictionary(Of String, FinishedReportScriptSubreportState)
End Class

Class FinishedReportScriptDataState
    Public Property IsTable As Boolean
    Public Property Xml As Byte()
    Public Property Schema As String = ""
    Public Property Views As New List(Of FinishedReportRenderView)
End Class

Class FinishedReportRenderView
    Public Property Name As String = ""
    Public Property Filter As String = ""
    Public Property Sort As String = ""
    Public Property States As Integer
End Class

Class FinishedReportScriptSubreportState
    Public Property Layout As Byte()
    Public Property Bindings As FinishedReportScriptBindingState
End Class

''' <summary>
''' Designer-side counterpart of FinishedReportScriptSubreportState that holds a live DataSet and
''' designer bindings instead of serialized state.
''' </summary>
Class FinishedReportDesignerBoundSubreport
    Public Property Layout As Byte()
    Public Property Data As DataSet
    Public Property Bindings As FinishedReportDesignerBoundData
End Class

''' <summary>Export the native DevExpress API vocabulary used to design chart presentations.</summary>
Friend NotInheritable Class FinishedReportDesignerCapabilities
    ''' <summary>
    ''' Same four names that StyleSeries creates through NameOf. DescribeAppearance uses them as an
    ''' ordinal, case-sensitive filter, and Describe publishes them as indicatorTypes.
    ''' </summary>
    Private Shared ReadOnly MovingAverageTypes() As String = {"SimpleMovingAverage", "ExponentialMovingAverage", "WeightedMovingAverage", "TriangularMovingAverage"}
    ''' <summary>
    ''' Built once on first access. Each view type gets a throwaway XRChart hosting a single series,
    ''' so the view's property descriptors can be read, and the chart is disposed afterwards.
    ''' </summary>
    Private Shared ReadOnly SeriesCapabilities As New Lazy(Of Object())(
        Function()
            Dim views As New List(Of Object)
            For Each seriesViewType As ViewType In Net48.GetValues(Of ViewType)()
                Using chart As New DevExpress.XtraReports.UI.XRChart
                    Dim capabilitySeries As New Series("Capability", seriesViewType)
                    chart.Series.Add(capabilitySeries)
                    Dim properties = TypeDescriptor.GetProperties(capabilitySeries.View)
                    ' supportsColor needs a writable Color property, because SetNative rejects
                    ' read-only ones. supportsIndicators uses the same base-type test that
                    ' StyleSeries applies before adding indicators.
                    views.Add(New With {.viewType = seriesViewType.ToString, .nativeType = capabilitySeries.View.GetType.Name, .supportsColor = properties("Color") IsNot Nothing AndAlso Not properties("Color").IsReadOnly, .supportsLineThickness = properties("LineStyle") IsNot Nothing, .supportsIndicators = TypeOf capabilitySeries.View Is XYDiagram2DSeriesViewBase, .presentationProperties = FinishedReportDesignerChartPresentation.Describe(capabilitySeries)})
                End Using
            Next
            Return views.ToArray
        End Function)

    Friend Shared Function Describe() As String
        ' Identical presentation property arrays are stored once. For example, if the first three
        ' view types serialize to the same JSON, all three rows reference "s1", and the next
        ' distinct array becomes "s2".
        Dim presentationSets As New Dictionary(Of String, Object())(StringComparer.Ordinal)
        Dim setNames As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim rows As New List(Of Object())
        For Each capability As Object In SeriesCapabilities.Value
            ' The cached items are anonymous types typed as Object, so their fields are read
            ' through TypeDescriptor by name.
            Dim properties = TypeDescriptor.GetProperties(capability)
            Dim presentationProperties = DirectCast(properties("presentationProperties").GetValue(capability), Object())
            Dim setKey = JsonSerializer.Serialize(presentationProperties)
            Dim setName As String = Nothing
            If Not setNames.TryGetValue(setKey, setName) Then
                setName = "s" & (setNames.Count + 1).ToString(CultureInfo.InvariantCulture)
                setNames.Add(setKey, setName)
                presentationSets.Add(setName, presentationProperties)
            End If
            ' Row values must stay in the order of schemaNames below; reordering one without the
            ' other mislabels every column.
            rows.Add(New Object() {properties("viewType").GetValue(capability), properties("nativeType").GetValue(capability), properties("supportsColor").GetValue(capability), properties("supportsLineThickness").GetValue(capability), properties("supportsIndicators").GetValue(capability), setName})
        Next

        Const nativeSettings = "TopNOptions, label text/position/leader lines and legend patterns are native saved settings; use these before custom scripts."
        Const indicatorContract = "Each series can declare indicators: nativeType, name, pointsCount (positive), color (native color name or #RRGGBB), lineThickness (positive), showInLegend. Only compatible native 2D XY views accept indicators. Set series.color or lineThickness to style an individual series; empty color/zero thickness preserves its native default."
        Const indicatorDocument = "https://docs.devexpress.com/WindowsForms/8913/controls-and-libraries/chart-control/series/indicators?v=25.2"
        Const instruction = "set_chart_presentation changes an existing chart through chartProperties and seriesProperties [{name: exact series name, properties: [{name: native path, value: invariant string}]}]. It preserves existing series, bindings, filters, parameters, points and indicators. set_chart_series may supply the same seriesProperties after creating its series. Resolve presentationPropertiesSet in seriesPresentationPropertySets for installed view-specific paths, values and enums; current series details supply actual saved values. " & nativeSettings
        Const nativeTypeInstruction = "Resolve capabilities.nativeTypes.writablePropertiesSet through writablePropertySets for the exact target type. seriesViews rows use the ordered seriesViewColumns, with actual native type and support flags. A property allowed on XRLabel is not necessarily allowed on XRControlStyle. Set lineThickness=0 when supportsLineThickness=false (including Bar). Indicator line thickness is separate from the series view. Do not invent native properties. Custom script source is available only through the revision-checked set_report_scripts operation and its review/test workflow."
        Dim indicatorTypes = MovingAverageTypes
        Dim schemaNames = New String() {"viewType", "nativeType", "supportsColor", "supportsLineThickness", "supportsIndicators", "presentationPropertiesSet"}
        ' The runtime version comes from the loaded charts assembly, and allowedOptions is sorted
        ' ordinally so repeated calls produce identical text.
        Dim capabilities = JsonSerializer.Serialize(New With {Key .runtime = GetType(DevExpress.XtraCharts.Series).Assembly.GetName.Version.ToString, Key .indicatorTypes = indicatorTypes, Key .seriesViewColumns = schemaNames, Key .seriesViews = rows.ToArray, Key .seriesPresentationPropertySets = presentationSets, Key .instruction = instruction, Key .indicatorContract = indicatorContract, Key .indicatorDocument = indicatorDocument, Key .allowedOptions = FinishedReportDesignerExportReview.AllowedOptions.OrderBy(Function(name) name, StringComparer.Ordinal).ToArray, Key .allowedOptionClassifications = FinishedReportDesignerExportReview.DescribeOptions(), Key .nativeTypeInstruction = nativeTypeInstruction})
        Return "# Native Chart Capabilities" & vbCrLf & capabilities
    End Function

    ''' <summary>
    ''' Returns Nothing for a null series. An empty or missing color becomes "", and a view without
    ''' LineStyle reports thickness 0, which matches the values StyleSeries treats as "leave
    ''' unchanged".
    ''' </summary>
    Friend Shared Function DescribeAppearance(series As Series) As Object
        If series Is Nothing Then Return Nothing
        Dim properties = TypeDescriptor.GetProperties(series.View)
        Dim viewColor = properties("Color")?.GetValue(series.View)
        Dim viewLineStyle = properties("LineStyle")?.GetValue(series.View)
        Dim indicatorView = TryCast(series.View, XYDiagram2DSeriesViewBase)
        ' Views that are not 2D XY have no indicator collection, so they report empty indicator
        ' lists.
        Dim indicators = If(indicatorView Is Nothing, Enumerable.Empty(Of Indicator)(), indicatorView.Indicators.Cast(Of Indicator)()).ToArray
        ' Moving averages whose type name is one of the four known names are fully described.
        ' Every other indicator, including other MovingAverage subclasses, is reported only by its
        ' type name under unsupportedIndicators.
        Return New With {.color = If(TypeOf viewColor Is Color, ColorLiteral(DirectCast(viewColor, Color)), ""), .lineThickness = If(viewLineStyle Is Nothing, 0, Convert.ToInt32(TypeDescriptor.GetProperties(viewLineStyle)("Thickness").GetValue(viewLineStyle), CultureInfo.InvariantCulture)), .indicators = indicators.OfType(Of MovingAverage).Where(Function(item) MovingAverageTypes.Contains(item.GetType.Name, StringComparer.Ordinal)).Select(Function(item) New FinishedReportDesignerIndicator With {.nativeType = item.GetType.Name, .name = item.Name, .pointsCount = item.PointsCount, .color = ColorLiteral(item.Color), .lineThickness = item.LineStyle.Thickness, .showInLegend = item.ShowInLegend}).ToArray, .unsupportedIndicators = indicators.Where(Function(item) Not MovingAverageTypes.Contains(item.GetType.Name, StringComparer.Ordinal)).Select(Function(item) item.GetType.Name).ToArray}
    End Function

    ''' <summary>
    ''' Indicators are appended to the view's existing collection and are not replaced. Each one is
    ''' validated just before it is added.
    ''' </summary>
    Friend Shared Sub StyleSeries(series As Series, definition As FinishedReportDesignerChartSeries)
        ' Throws through SetNative when the view has no writable Color property, so a color on an
        ' unsupported view fails and is not ignored.
        If Not String.IsNullOrWhiteSpace(definition.color) Then SetNative(series.View, "Color", ParseColor(definition.color))
        If definition.lineThickness <> 0 Then
            ' Zero means "keep default", while any other value outside 1..20 throws. For example,
            ' 25 and -3 both fail, and 4 is applied.
            If definition.lineThickness < 1 OrElse definition.lineThickness > 20 Then Throw New InvalidOperationException("Series line thickness must be between 1 and 20.")
            Dim viewLineStyle = TypeDescriptor.GetProperties(series.View)("LineStyle")?.GetValue(series.View)
            If viewLineStyle Is Nothing Then Throw New InvalidOperationException("This series view does not support LineStyle.")
            SetNative(viewLineStyle, "Thickness", definition.lineThickness)
        End If

        Dim indicatorView = TryCast(series.View, XYDiagram2DSeriesViewBase)
        ' Fails up front when indicators are requested on a view that cannot hold them.
        If definition.indicators.Count > 0 AndAlso indicatorView Is Nothing Then Throw New InvalidOperationException("Moving-average indicators require a compatible native 2D XY series view.")
        For Each item In definition.indicators
            If item.pointsCount < 1 Then Throw New InvalidOperationException("Moving-average pointsCount must be positive.")
            Dim average As MovingAverage = Nothing
            ' Option Compare Text makes this match case-insensitive, so "simplemovingaverage" is
            ' accepted, although DescribeAppearance reports exact type names.
            Select Case item.nativeType
                Case NameOf(SimpleMovingAverage)
                    average = New SimpleMovingAverage
                Case NameOf(ExponentialMovingAverage)
                    average = New ExponentialMovingAverage
                Case NameOf(WeightedMovingAverage)
                    average = New WeightedMovingAverage
                Case NameOf(TriangularMovingAverage)
                    average = New TriangularMovingAverage
                Case Else
                    Throw New InvalidOperationException("Unsupported native indicator type.")
            End Select
            average.Name = item.name
            average.PointsCount = item.pointsCount
            average.ShowInLegend = item.showInLegend
            ' Unlike the series thickness, zero is not a default here: an indicator must state a
            ' thickness from 1 to 20.
            If item.lineThickness < 1 OrElse item.lineThickness > 20 Then Throw New InvalidOperationException("Indicator line thickness must be between 1 and 20.")
            average.LineStyle.Thickness = item.lineThickness
            If Not String.IsNullOrWhiteSpace(item.color) Then average.Color = ParseColor(item.color)
            indicatorView.Indicators.Add(average)
        Next
    End Sub

    ''' <summary>
    ''' Converts names or hex forms with the invariant culture. An unrecognized string makes the
    ''' converter throw.
    ''' </summary>
    Private Shared Function ParseColor(value As String) As Color
        Return CType(New ColorConverter().ConvertFromInvariantString(value), Color)
    End Function

    Private Shared Function ColorLiteral(value As Color) As String
        ' An empty color becomes "", which StyleSeries treats as no color when it reads the value
        ' back.
        Return If(value.IsEmpty, "", New ColorConverter().ConvertToInvariantString(value))
    End Function

    ''' <summary>
    ''' Looks up the property by descriptor name on any target, including a LineStyle object. A
    ''' missing or read-only property raises InvalidOperationException instead of failing silently.
    ''' </summary>
    Private Shared Sub SetNative(target As Object, name As String, value As Object)
        Dim property_ = TypeDescriptor.GetProperties(target)(name)
        If property_ Is Nothing OrElse property_.IsReadOnly Then Throw New InvalidOperationException($"This native series view does not support '{name}'.")
        property_.SetValue(target, value)
    End Sub
End Class
