' Stands in for DevExpress DashboardCommon: a dashboard keeps its items, data items, data sources, parameters and layout, and saves/loads them as XML.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq

Namespace DevExpress.DashboardCommon

#Region "Enums"
    Public Enum SummaryType
        Sum
        Min
        Max
        Average
        Count
        CountDistinct
    End Enum
    Public Enum DateTimeGroupInterval
        Year
        Quarter
        Month
        Day
        DayMonthYear
        MonthYear
        QuarterYear
        DateHour
        None
    End Enum
    Public Enum TextGroupInterval
        None
        Alphabetical
    End Enum
    Public Enum DimensionTopNMode
        Top
        Bottom
    End Enum
    Public Enum DashboardItemMasterFilterMode
        None
        [Single]
        Multiple
    End Enum
    Public Enum SimpleSeriesType
        Bar
        StackedBar
        FullStackedBar
        Point
        Line
        StackedLine
        FullStackedLine
        StepLine
        Spline
        Area
        StackedArea
        FullStackedArea
        StepArea
        SplineArea
    End Enum
    Public Enum PieValueType
        None
        Argument
        Value
        ArgumentAndValue
        Percent
        ValueAndPercent
        ArgumentAndPercent
        ArgumentValueAndPercent
    End Enum
    Public Enum PieLabelPosition
        Outside
        Inside
    End Enum
    Public Enum GaugeViewType
        CircularFull
        CircularHalf
        CircularQuarterLeft
        CircularQuarterRight
        CircularThreeFourth
        LinearHorizontal
        LinearVertical
    End Enum
    Public Enum ComboBoxDashboardItemType
        Standard
        Checked
    End Enum
    Public Enum ListBoxDashboardItemType
        Checked
        Radio
    End Enum
    Public Enum DataItemNumericFormatType
        Auto
        General
        Number
        Currency
        Scientific
        Percent
    End Enum
    Public Enum DataItemNumericUnit
        Auto
        Ones
        Thousands
        Millions
        Billions
    End Enum
    Public Enum CalculatedFieldType
        [Object]
        [String]
        [Integer]
        [Decimal]
        [Double]
        [Boolean]
        DateTime
    End Enum
    Public Enum ShapefileArea
        WorldCountries
        Europe
        Asia
        NorthAmerica
        SouthAmerica
        Africa
        USA
        Canada
    End Enum
    Public Enum PointLabelPosition
        Outside
        Inside
    End Enum
    Public Enum DashboardExportImageFormat
        Png
        Jpeg
        Gif
    End Enum
#End Region

#Region "Collections and small parts"
    ''' <summary>A list the dashboard objects keep their parts in.</summary>
    Public Class DashboardCollection(Of T)
        Inherits Collection(Of T)
        Public Sub AddRange(items As IEnumerable(Of T))
            For Each i In items
                Add(i)
            Next
        End Sub
        Public Sub Move(oldIndex As Integer, newIndex As Integer)
            Dim x = Me(oldIndex)
            RemoveAt(oldIndex)
            Insert(newIndex, x)
        End Sub
    End Class

    Public Class DimensionCollection
        Inherits DashboardCollection(Of Dimension)
    End Class
    Public Class MeasureCollection
        Inherits DashboardCollection(Of Measure)
    End Class

    Public Class CustomProperties
        Private ReadOnly values As New Dictionary(Of String, String)
        Public Function GetValue(name As String) As String
            Dim v As String = Nothing
            Return If(values.TryGetValue(name, v), v, Nothing)
        End Function
        Public Sub SetValue(name As String, value As String, Optional allowUndo As Boolean = True)
            values(name) = value
        End Sub
        Public Sub Remove(name As String)
            values.Remove(name)
        End Sub
        Friend ReadOnly Property All As Dictionary(Of String, String)
            Get
                Return values
            End Get
        End Property
    End Class

    Public Class DashboardTitle
        Public Property Text As String = ""
        Public Property Visible As Boolean = True
    End Class

    Public Class DataItemNumericFormat
        Public Property FormatType As DataItemNumericFormatType
        Public Property Unit As DataItemNumericUnit
        Public Property Precision As Integer = 2
        Public Property IncludeGroupSeparator As Boolean
    End Class

    Public Class DimensionTopNOptions
        Public Property Enabled As Boolean
        Public Property Mode As DimensionTopNMode
        Public Property Count As Integer = 5
        Public Property Measure As Measure
        Public Property ShowOthers As Boolean
    End Class

    Public Class DashboardItemInteractivityOptions
        Public Property MasterFilterMode As DashboardItemMasterFilterMode
        Public Property IsMasterFilter As Boolean
    End Class
#End Region

#Region "Data items"
    Public MustInherit Class DataItem
        Public Property UniqueId As String
        Public Property DataMember As String
        Public Property Name As String
        Public ReadOnly Property NumericFormat As New DataItemNumericFormat
    End Class

    Public Class Dimension
        Inherits DataItem
        Public Sub New()
        End Sub
        Public Sub New(dataMember As String)
            Me.DataMember = dataMember
        End Sub
        Public Sub New(id As String, dataMember As String)
            UniqueId = id
            Me.DataMember = dataMember
        End Sub
        Public ReadOnly Property TopNOptions As New DimensionTopNOptions
        Public Property DateTimeGroupInterval As DateTimeGroupInterval = DateTimeGroupInterval.Year
        Public Property TextGroupInterval As TextGroupInterval
    End Class

    Public Class Measure
        Inherits DataItem
        Public Sub New()
        End Sub
        Public Sub New(dataMember As String)
            Me.DataMember = dataMember
        End Sub
        Public Sub New(dataMember As String, summaryType As SummaryType)
            Me.DataMember = dataMember
            Me.SummaryType = summaryType
        End Sub
        Public Property SummaryType As SummaryType
        Public Property FilterString As String
        Public Property Expression As String
        Public Property Calculation As MeasureCalculation
        Public Property WindowDefinition As MeasureCalculationWindowDefinition
        ''' <summary>The measure's id, as its item data names it.</summary>
        Public ReadOnly Property ID As String
            Get
                Return UniqueId
            End Get
        End Property
        ''' <summary>The data-source column the measure summarizes.</summary>
        Public ReadOnly Property ColumnName As String
            Get
                Return DataMember
            End Get
        End Property
    End Class

    ''' <summary>A parameter's fixed list of look-up values.</summary>
    Public Class StaticListLookUpSettings
        Public Property Values As String() = New String() {}
    End Class

    Public MustInherit Class MeasureCalculation
    End Class

    Public MustInherit Class MeasureCalculationWindowDefinition
    End Class

    Public Enum GridWindowDefinitionMode
        Rows
        Columns
    End Enum

    Public Class GridWindowDefinition
        Inherits MeasureCalculationWindowDefinition
        Public Property DefinitionMode As GridWindowDefinitionMode
    End Class

    ''' <summary>The data items an item uses; DataItems lists them and gives each a unique id.</summary>
    Public Class DataItemRepository
        Private ReadOnly owner As DataDashboardItem
        Friend Sub New(owner As DataDashboardItem)
            Me.owner = owner
        End Sub
        Friend ReadOnly Property DataItems As IEnumerable(Of DataItem)
            Get
                Dim list = owner.CollectDataItems().Where(Function(d) d IsNot Nothing).Distinct().ToList()
                Dim n = 0
                For Each d In list
                    If String.IsNullOrEmpty(d.UniqueId) Then
                        Do
                            d.UniqueId = "DataItem" & n
                            n += 1
                        Loop While list.Where(Function(x) x.UniqueId = d.UniqueId).Count() > 1
                    End If
                Next
                Return list
            End Get
        End Property
    End Class
#End Region

#Region "Data sources and parameters"
    Public Interface IDashboardDataSource
        Inherits Native.IDashboardComponent
        Property Data As Object
    End Interface

    Public Class CalculatedField
        Public Sub New()
        End Sub
        Public Sub New(name As String, expression As String)
            Me.Name = name
            Me.Expression = expression
        End Sub
        Public Property Name As String
        Public Property Expression As String
        Public Property DataMember As String
        Public Property DataType As CalculatedFieldType
    End Class

    Public Class DashboardObjectDataSource
        Inherits DevExpress.DataAccess.ObjectBinding.ObjectDataSource
        Implements IDashboardDataSource
        Public Sub New()
        End Sub
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public Sub New(name As String, dataSource As Object)
            Me.Name = name
            Me.DataSource = dataSource
        End Sub
        Private Property IDashboardComponent_Name As String Implements Native.IDashboardComponent.Name
            Get
                Return Name
            End Get
            Set(value As String)
                Name = value
            End Set
        End Property
        Public Property ComponentName As String Implements Native.IDashboardComponent.ComponentName
        Public Property Data As Object Implements IDashboardDataSource.Data
            Get
                Return DataSource
            End Get
            Set(value As Object)
                DataSource = value
            End Set
        End Property
        Public Property Filter As String
        Public ReadOnly Property CalculatedFields As New DashboardCollection(Of CalculatedField)
    End Class

    Public Class DashboardParameter
        Public Sub New()
        End Sub
        Public Sub New(name As String, type As Type, value As Object)
            Me.Name = name
            Me.Type = type
            Me.Value = value
        End Sub
        Public Property Name As String
        Public Property Type As Type = GetType(String)
        Public Property Value As Object
        Public Property Description As String
        Public Property Visible As Boolean = True
        Public Property AllowNull As Boolean
        Public Property AllowMultiselect As Boolean
        Public Property LookUpSettings As Object
    End Class

    ''' <summary>A dashboard's data sources; one added without a ComponentName gets the next free dashboardObjectDataSourceN.</summary>
    Public Class DashboardDataSourceCollection
        Inherits DashboardCollection(Of IDashboardDataSource)
        Protected Overrides Sub InsertItem(index As Integer, item As IDashboardDataSource)
            Dim n = Count + 1
            While String.IsNullOrEmpty(item.ComponentName) AndAlso Me.Any(Function(s) s.ComponentName = "dashboardObjectDataSource" & n)
                n += 1
            End While
            If String.IsNullOrEmpty(item.ComponentName) Then item.ComponentName = "dashboardObjectDataSource" & n
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    Public Class DashboardParameterCollection
        Inherits DashboardCollection(Of DashboardParameter)
        Default Public Overloads ReadOnly Property Item(name As String) As DashboardParameter
            Get
                Return Me.FirstOrDefault(Function(p) p.Name = name)
            End Get
        End Property
    End Class
#End Region

#Region "Items"
    Public MustInherit Class DashboardItem
        Implements Native.IDashboardComponent
        Public Property ComponentName As String Implements Native.IDashboardComponent.ComponentName
        Public Property Name As String Implements Native.IDashboardComponent.Name
        Public Property ShowCaption As Boolean = True
        Public Property ParentContainer As DashboardItem
        Public ReadOnly Property CustomProperties As New CustomProperties
    End Class

    Public MustInherit Class DataDashboardItem
        Inherits DashboardItem
        Public Sub New()
            DataItemRepository = New DataItemRepository(Me)
        End Sub
        Public Property DataSource As IDashboardDataSource
        Public Property DataMember As String
        Public Property FilterString As String
        Public Property VisibleDataFilterString As String
        Public ReadOnly Property HiddenDimensions As New DimensionCollection
        Public ReadOnly Property HiddenMeasures As New MeasureCollection
        Public ReadOnly Property InteractivityOptions As New DashboardItemInteractivityOptions
        Public ReadOnly Property DataItemRepository As DataItemRepository

        ''' <summary>The item's dimensions and measures, hidden ones last.</summary>
        Friend Overridable Function CollectDataItems() As IEnumerable(Of DataItem)
            Return Axes().SelectMany(Function(a) a.Value).Cast(Of DataItem)().Concat(Measures()).Concat(HiddenDimensions).Concat(HiddenMeasures)
        End Function

        ''' <summary>Dimensions by axis name, as the item's data is read back.</summary>
        Friend Overridable Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension))
        End Function

        Friend Overridable Function Measures() As IEnumerable(Of Measure)
            Return Enumerable.Empty(Of Measure)()
        End Function

        Protected Shared Function Axis(ParamArray dims As IEnumerable(Of Dimension)()) As List(Of Dimension)
            Return dims.Where(Function(d) d IsNot Nothing).SelectMany(Function(d) d).Where(Function(d) d IsNot Nothing).ToList()
        End Function
    End Class

    Public MustInherit Class SeriesDashboardItem
        Inherits DataDashboardItem
        Public ReadOnly Property SeriesDimensions As New DimensionCollection
    End Class

    Public MustInherit Class ChartSeries
        Public Property PlotOnSecondaryAxis As Boolean
        Public Property Name As String
        Friend MustOverride Function Measures() As IEnumerable(Of Measure)
    End Class

    Public Class SimpleSeries
        Inherits ChartSeries
        Public Sub New()
        End Sub
        Public Sub New(seriesType As SimpleSeriesType)
            Me.SeriesType = seriesType
        End Sub
        Public Property SeriesType As SimpleSeriesType
        Public Property Value As Measure
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return {Value}
        End Function
    End Class

    Public Class ChartAxisY
        Public Property Title As String
        Public Property TitleVisible As Boolean = True
    End Class

    Public Class ChartPane
        Public Property Name As String
        Public ReadOnly Property Series As New DashboardCollection(Of ChartSeries)
        Public ReadOnly Property PrimaryAxisY As New ChartAxisY
        Public ReadOnly Property SecondaryAxisY As New ChartAxisY
    End Class

    Public Class ChartDashboardItem
        Inherits SeriesDashboardItem
        Public Sub New()
            Panes.Add(New ChartPane With {.Name = "Pane 1"})
        End Sub
        Public ReadOnly Property Panes As New DashboardCollection(Of ChartPane)
        Public ReadOnly Property Arguments As New DimensionCollection
        Friend Overrides Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension)) From {{"Argument", Axis(Arguments)}, {"Series", Axis(SeriesDimensions)}}
        End Function
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return Panes.SelectMany(Function(p) p.Series).SelectMany(Function(s) s.Measures())
        End Function
    End Class

    Public Class ScatterChartDashboardItem
        Inherits DataDashboardItem
        Public ReadOnly Property Arguments As New DimensionCollection
        Public Property AxisXMeasure As Measure
        Public Property AxisYMeasure As Measure
        Public Property Weight As Measure
        Friend Overrides Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension)) From {{"Argument", Axis(Arguments)}}
        End Function
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return {AxisXMeasure, AxisYMeasure, Weight}
        End Function
    End Class

    Public Class PieDashboardItem
        Inherits SeriesDashboardItem
        Public ReadOnly Property Values As New MeasureCollection
        Public ReadOnly Property Arguments As New DimensionCollection
        Public Property LabelPosition As PieLabelPosition
        Public Property LabelContentType As PieValueType = PieValueType.Percent
        Public Property TooltipContentType As PieValueType = PieValueType.ArgumentValueAndPercent
        Friend Overrides Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension)) From {{"Argument", Axis(Arguments)}, {"Series", Axis(SeriesDimensions)}}
        End Function
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return Values
        End Function
    End Class

    Public MustInherit Class CardLayoutTemplate
    End Class
    Public Class CardStretchedLayoutTemplate
        Inherits CardLayoutTemplate
    End Class
    Public Class CardCompactLayoutTemplate
        Inherits CardLayoutTemplate
    End Class
    Public Class CardCenteredLayoutTemplate
        Inherits CardLayoutTemplate
    End Class

    Public Class Card
        Public Sub New()
        End Sub
        Public Sub New(actualValue As Measure)
            Me.ActualValue = actualValue
        End Sub
        Public Sub New(actualValue As Measure, targetValue As Measure)
            Me.ActualValue = actualValue
            Me.TargetValue = targetValue
        End Sub
        Public Property ActualValue As Measure
        Public Property TargetValue As Measure
        Public Property LayoutTemplate As CardLayoutTemplate = New CardStretchedLayoutTemplate()
    End Class

    Public Class CardDashboardItem
        Inherits SeriesDashboardItem
        Public ReadOnly Property Cards As New DashboardCollection(Of Card)
        Friend Overrides Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension)) From {{"Default", Axis(SeriesDimensions)}}
        End Function
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return Cards.SelectMany(Function(c) {c.ActualValue, c.TargetValue})
        End Function
    End Class

    Public Class Gauge
        Public Sub New()
        End Sub
        Public Sub New(actualValue As Measure)
            Me.ActualValue = actualValue
        End Sub
        Public Sub New(actualValue As Measure, targetValue As Measure)
            Me.ActualValue = actualValue
            Me.TargetValue = targetValue
        End Sub
        Public Property ActualValue As Measure
        Public Property TargetValue As Measure
    End Class

    Public Class GaugeDashboardItem
        Inherits SeriesDashboardItem
        Public ReadOnly Property Gauges As New DashboardCollection(Of Gauge)
        Public Property ViewType As GaugeViewType
        Friend Overrides Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension)) From {{"Default", Axis(SeriesDimensions)}}
        End Function
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return Gauges.SelectMany(Function(c) {c.ActualValue, c.TargetValue})
        End Function
    End Class

    Public MustInherit Class GridColumnBase
        Public Property Name As String
        Friend MustOverride Function Item() As DataItem
    End Class
    Public Class GridDimensionColumn
        Inherits GridColumnBase
        Public Sub New()
        End Sub
        Public Sub New(dimension As Dimension)
            Me.Dimension = dimension
        End Sub
        Public Property Dimension As Dimension
        Friend Overrides Function Item() As DataItem
            Return Dimension
        End Function
    End Class
    Public Class GridMeasureColumn
        Inherits GridColumnBase
        Public Sub New()
        End Sub
        Public Sub New(measure As Measure)
            Me.Measure = measure
        End Sub
        Public Property Measure As Measure
        Friend Overrides Function Item() As DataItem
            Return Measure
        End Function
    End Class

    Public Class GridDashboardItem
        Inherits DataDashboardItem
        Public ReadOnly Property Columns As New DashboardCollection(Of GridColumnBase)
        Friend Overrides Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension)) From {{"Default", Columns.OfType(Of GridDimensionColumn)().Select(Function(c) c.Dimension).Where(Function(d) d IsNot Nothing).ToList()}}
        End Function
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return Columns.OfType(Of GridMeasureColumn)().Select(Function(c) c.Measure)
        End Function
    End Class

    Public Class PivotDashboardItem
        Inherits DataDashboardItem
        Public ReadOnly Property Rows As New DimensionCollection
        Public ReadOnly Property Columns As New DimensionCollection
        Public ReadOnly Property Values As New MeasureCollection
        Friend Overrides Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension)) From {{"Row", Axis(Rows)}, {"Column", Axis(Columns)}}
        End Function
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return Values
        End Function
    End Class

    Public Class TreemapDashboardItem
        Inherits DataDashboardItem
        Public ReadOnly Property Values As New MeasureCollection
        Public ReadOnly Property Arguments As New DimensionCollection
        Friend Overrides Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension)) From {{"Default", Axis(Arguments)}}
        End Function
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return Values
        End Function
    End Class

    Public MustInherit Class FilterElementDashboardItem
        Inherits DataDashboardItem
        Public ReadOnly Property FilterDimensions As New DimensionCollection
        Friend Overrides Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension)) From {{"Default", Axis(FilterDimensions)}}
        End Function
    End Class
    Public Class ComboBoxDashboardItem
        Inherits FilterElementDashboardItem
        Public Property ComboBoxType As ComboBoxDashboardItemType
    End Class
    Public Class ListBoxDashboardItem
        Inherits FilterElementDashboardItem
        Public Property ListBoxType As ListBoxDashboardItemType
    End Class
    Public Class TreeViewDashboardItem
        Inherits FilterElementDashboardItem
    End Class

    Public Class DateFilterDashboardItem
        Inherits DataDashboardItem
        Public Property Dimension As Dimension
        Friend Overrides Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension)) From {{"Default", Axis({Dimension})}}
        End Function
    End Class

    Public Class RangeFilterDashboardItem
        Inherits SeriesDashboardItem
        Public Property Argument As Dimension
        Public ReadOnly Property Series As New DashboardCollection(Of ChartSeries)
        Friend Overrides Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension)) From {{"Argument", Axis({Argument})}, {"Series", Axis(SeriesDimensions)}}
        End Function
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return Series.SelectMany(Function(s) s.Measures())
        End Function
    End Class

    Public MustInherit Class MapDashboardItem
        Inherits DataDashboardItem
        Public Property Area As ShapefileArea
        Public ReadOnly Property TooltipMeasures As New MeasureCollection
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return TooltipMeasures
        End Function
    End Class

    Public Class ValueMap
        Public Sub New()
        End Sub
        Public Sub New(value As Measure)
            Me.Value = value
        End Sub
        Public Property Value As Measure
    End Class

    Public Class ChoroplethMapDashboardItem
        Inherits MapDashboardItem
        Public Property AttributeDimension As Dimension
        Public Property AttributeName As String
        Public Property TooltipAttributeName As String
        Public ReadOnly Property Maps As New DashboardCollection(Of ValueMap)
        Friend Overrides Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension)) From {{"Default", Axis({AttributeDimension})}}
        End Function
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return Maps.Select(Function(m) m.Value).Concat(TooltipMeasures)
        End Function
    End Class

    Public MustInherit Class GeoPointMapDashboardItemBase
        Inherits MapDashboardItem
        Public Property Latitude As Dimension
        Public Property Longitude As Dimension
        Public ReadOnly Property TooltipDimensions As New DimensionCollection
        Friend Overrides Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension)) From {{"Default", Axis({Latitude, Longitude}, TooltipDimensions)}}
        End Function
    End Class
    Public Class GeoPointMapDashboardItem
        Inherits GeoPointMapDashboardItemBase
        Public Property Value As Measure
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return {Value}.Concat(TooltipMeasures)
        End Function
    End Class
    Public Class BubbleMapDashboardItem
        Inherits GeoPointMapDashboardItemBase
        Public Property Weight As Measure
        Public Property Color As Measure
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return {Weight, Color}.Concat(TooltipMeasures)
        End Function
    End Class
    Public Class PieMapDashboardItem
        Inherits GeoPointMapDashboardItemBase
        Public Property Argument As Dimension
        Public ReadOnly Property Values As New MeasureCollection
        Friend Overrides Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension)) From {{"Default", Axis({Latitude, Longitude, Argument}, TooltipDimensions)}}
        End Function
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return Values.Concat(TooltipMeasures)
        End Function
    End Class

    Public Class BoundImageDashboardItem
        Inherits DataDashboardItem
        Public Property ImageDimension As Dimension
        Public Property ImageAltTextDimension As Dimension
        Friend Overrides Function Axes() As Dictionary(Of String, List(Of Dimension))
            Return New Dictionary(Of String, List(Of Dimension)) From {{"Default", Axis({ImageDimension, ImageAltTextDimension})}}
        End Function
    End Class

    Public Class TextBoxDashboardItem
        Inherits DataDashboardItem
        Public Property Text As String
        Public ReadOnly Property Values As New MeasureCollection
        Friend Overrides Function Measures() As IEnumerable(Of Measure)
            Return Values
        End Function
    End Class

    Public Class ImageDashboardItem
        Inherits DashboardItem
        Public Property Url As String
        Public Property ImageData As Byte()
        Public Property ImageAltText As String
    End Class

    Public Enum DashboardLayoutGroupOrientation
        Horizontal
        Vertical
    End Enum

    ''' <summary>What an item's ParentContainer is: a group or a tab container.</summary>
    Public Interface IDashboardItemContainer
    End Interface

    ''' <summary>A group or tab page: a container other items name as their ParentContainer.</summary>
    Public Class DashboardItemGroup
        Inherits DashboardItem
        Implements IDashboardItemContainer
        Public Sub Add(item As DashboardItem)
            item.ParentContainer = Me
        End Sub
    End Class

    Public Class DashboardTabPage
        Inherits DashboardItemGroup
    End Class

    Public Class TabContainerDashboardItem
        Inherits DashboardItem
        Implements IDashboardItemContainer
        Public ReadOnly Property TabPages As New DashboardCollection(Of DashboardTabPage)
        Public Function CreateTabPage() As DashboardTabPage
            Dim page As New DashboardTabPage With {.ParentContainer = Me, .Name = "Page " & (TabPages.Count + 1)}
            page.ComponentName = ComponentName & "_page" & (TabPages.Count + 1)
            TabPages.Add(page)
            Return page
        End Function
    End Class

    Public Class DashboardItemCollection
        Inherits DashboardCollection(Of DashboardItem)
        Default Public Overloads ReadOnly Property Item(componentName As String) As DashboardItem
            Get
                Return Me.FirstOrDefault(Function(i) i.ComponentName = componentName)
            End Get
        End Property
    End Class
#End Region

#Region "Layout"
    Public Class DashboardLayoutNode
        Public Property Parent As DashboardLayoutGroup
        Public Property Weight As Double = 1
        Public Property DashboardItem As DashboardItem
        Public ReadOnly Property ItemName As String
            Get
                Return DashboardItem?.ComponentName
            End Get
        End Property

        Private Sub MoveNextTo(target As DashboardLayoutNode, after As Boolean)
            If target Is Nothing OrElse target Is Me OrElse target.Parent Is Nothing Then Return
            Parent?.ChildNodes.Remove(Me)
            Dim siblings = target.Parent.ChildNodes
            siblings.Insert(siblings.IndexOf(target) + If(after, 1, 0), Me)
            Parent = target.Parent
        End Sub
        Public Sub MoveRight(target As DashboardLayoutNode)
            MoveNextTo(target, True)
        End Sub
        Public Sub MoveLeft(target As DashboardLayoutNode)
            MoveNextTo(target, False)
        End Sub
        ''' <summary>
        ''' In this stub, MoveBelow and MoveAbove ignore orientation. Like MoveRight and MoveLeft,
        ''' they only insert the node after or before the target in the target's parent list.
        ''' DevExpress places the node under or over the target, and wraps the two in a new vertical
        ''' group when their parent runs horizontally.
        ''' </summary>
        Public Sub MoveBelow(target As DashboardLayoutNode)
            MoveNextTo(target, True)
        End Sub
        Public Sub MoveAbove(target As DashboardLayoutNode)
            MoveNextTo(target, False)
        End Sub
        ''' <summary>The moves with the share of the group the node takes.</summary>
        Public Sub MoveRight(target As DashboardLayoutNode, weight As Double)
            MoveRight(target) : Me.Weight = weight
        End Sub
        Public Sub MoveLeft(target As DashboardLayoutNode, weight As Double)
            MoveLeft(target) : Me.Weight = weight
        End Sub
        Public Sub MoveBelow(target As DashboardLayoutNode, weight As Double)
            MoveBelow(target) : Me.Weight = weight
        End Sub
        Public Sub MoveAbove(target As DashboardLayoutNode, weight As Double)
            MoveAbove(target) : Me.Weight = weight
        End Sub
    End Class

    Public Class DashboardLayoutItem
        Inherits DashboardLayoutNode
        Public Sub New()
        End Sub
        Public Sub New(item As DashboardItem, weight As Double)
            DashboardItem = item
            Me.Weight = weight
        End Sub
    End Class

    Public Class DashboardLayoutGroup
        Inherits DashboardLayoutNode
        Public ReadOnly Property ChildNodes As New DashboardCollection(Of DashboardLayoutNode)
        Public Property Orientation As DashboardLayoutGroupOrientation
        Public Sub New()
        End Sub
        Public Sub New(orientation As DashboardLayoutGroupOrientation, weight As Double, ParamArray nodes As DashboardLayoutNode())
            Me.Orientation = orientation
            Me.Weight = weight
            For Each node In nodes
                node.Parent = Me
                ChildNodes.Add(node)
            Next
        End Sub

        Public Function FindRecursive(item As DashboardItem) As DashboardLayoutNode
            For Each n In ChildNodes
                If n.DashboardItem Is item Then Return n
                Dim g = TryCast(n, DashboardLayoutGroup)
                Dim found = g?.FindRecursive(item)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function
    End Class
#End Region

#Region "Color scheme"
    Public Class MeasureDefinition
        Public Sub New()
        End Sub
        Public Sub New(dataMember As String, summaryType As SummaryType, Optional filterString As String = Nothing, Optional expression As String = Nothing, Optional calculation As MeasureCalculation = Nothing, Optional windowDefinition As MeasureCalculationWindowDefinition = Nothing)
            Me.DataMember = dataMember
            Me.SummaryType = summaryType
            Me.FilterString = filterString
            Me.Expression = expression
            Me.Calculation = calculation
            Me.WindowDefinition = windowDefinition
        End Sub
        Public Property DataMember As String
        Public Property SummaryType As SummaryType
        Public Property FilterString As String
        Public Property Expression As String
        Public Property Calculation As MeasureCalculation
        Public Property WindowDefinition As MeasureCalculationWindowDefinition
    End Class
    Public Class ColorSchemeMeasureKey
        Public Sub New()
        End Sub
        Public Sub New(definitions As IEnumerable(Of MeasureDefinition))
            MeasureDefinitions.AddRange(definitions)
        End Sub
        Public ReadOnly Property MeasureDefinitions As New List(Of MeasureDefinition)
    End Class
    Public Class DimensionDefinition
        Public Sub New()
        End Sub
        Public Sub New(dataMember As String, dateTimeGroupInterval As DateTimeGroupInterval)
            Me.DataMember = dataMember
            Me.DateTimeGroupInterval = dateTimeGroupInterval
        End Sub
        Public Sub New(dataMember As String, textGroupInterval As TextGroupInterval)
            Me.DataMember = dataMember
            Me.TextGroupInterval = textGroupInterval
        End Sub
        Public Property DataMember As String
        Public Property DateTimeGroupInterval As DateTimeGroupInterval = DateTimeGroupInterval.Year
        Public Property TextGroupInterval As TextGroupInterval
    End Class
    Public Class ColorSchemeDimensionKey
        Public Sub New()
        End Sub
        Public Sub New(definition As DimensionDefinition, value As Object)
            DimensionDefinition = definition
            Me.Value = value
        End Sub
        Public Property DimensionDefinition As DimensionDefinition
        Public Property Value As Object
    End Class
    Public Class ColorDefinition
        Public Sub New()
        End Sub
        Public Sub New(color As Color)
            Me.Color = color
        End Sub
        Public Property Color As Color
    End Class
    Public Class ColorSchemeEntry
        Public Property DataSource As IDashboardDataSource
        Public Property DataMember As String
        Public ReadOnly Property DimensionKeys As New List(Of ColorSchemeDimensionKey)
        Public Property MeasureKey As ColorSchemeMeasureKey
        Public Property ColorDefinition As ColorDefinition
    End Class
#End Region

#Region "Dashboard"
    Public Class Dashboard
        Implements IDisposable

        Public ReadOnly Property Items As New DashboardItemCollection
        Public ReadOnly Property Groups As New DashboardCollection(Of DashboardItemGroup)
        Public ReadOnly Property DataSources As New DashboardDataSourceCollection
        Public ReadOnly Property Parameters As New DashboardParameterCollection
        Public ReadOnly Property ColorScheme As New DashboardCollection(Of ColorSchemeEntry)
        Public ReadOnly Property CustomProperties As New CustomProperties
        Public ReadOnly Property Title As New DashboardTitle
        Public Property LayoutRoot As DashboardLayoutGroup = New DashboardLayoutGroup()
        Public Property RequestParameters As Boolean = True
        Private updateLevel As Integer

        ''' <summary>Changes between BeginUpdate and EndUpdate rebuild the layout once, at the end.</summary>
        Public Sub BeginUpdate()
            updateLevel += 1
        End Sub

        Public Sub EndUpdate()
            If updateLevel > 0 Then updateLevel -= 1
            If updateLevel = 0 Then RebuildLayout()
        End Sub

        ''' <summary>Lays the items out in one row, grouped under their containers.</summary>
        Public Sub RebuildLayout()
            Dim root As New DashboardLayoutGroup()
            Dim nodes As New Dictionary(Of DashboardItem, DashboardLayoutNode)
            Dim all = Items.Concat(Groups).Concat(Items.OfType(Of TabContainerDashboardItem)().SelectMany(Function(t) t.TabPages)).Distinct().ToList()
            For Each item In all
                Dim isContainer = TypeOf item Is DashboardItemGroup OrElse TypeOf item Is TabContainerDashboardItem
                nodes(item) = If(isContainer, CType(New DashboardLayoutGroup With {.DashboardItem = item}, DashboardLayoutNode), New DashboardLayoutItem With {.DashboardItem = item})
            Next
            For Each item In all
                Dim parentNode As DashboardLayoutNode = Nothing
                Dim parent = If(item.ParentContainer IsNot Nothing AndAlso nodes.TryGetValue(item.ParentContainer, parentNode), DirectCast(parentNode, DashboardLayoutGroup), root)
                nodes(item).Parent = parent
                parent.ChildNodes.Add(nodes(item))
            Next
            LayoutRoot = root
        End Sub

        Public Sub SaveToXml(path As String)
            Using fs As New FileStream(path, FileMode.Create)
                SaveToXml(fs)
            End Using
        End Sub

        Public Sub SaveToXml(stream As Stream)
            Native.DashboardXml.Save(Me).Save(stream)
        End Sub

        Public Sub LoadFromXml(path As String)
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
                LoadFromXml(fs)
            End Using
        End Sub

        Public Sub LoadFromXml(stream As Stream)
            LoadFromXDocument(XDocument.Load(stream))
        End Sub

        Public Sub LoadFromXDocument(document As XDocument)
            Native.DashboardXml.Load(Me, document)
        End Sub

        Public Function SaveToXDocument() As XDocument
            Return Native.DashboardXml.Save(Me)
        End Function

        ''' <summary>
        ''' Dispose does nothing in this stub, whereas the DevExpress Dashboard releases the
        ''' resources it holds when disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
#End Region

#Region "State"
    Public Class RangeFilterSelection
        Public Sub New(minimum As Object, maximum As Object)
            Me.Minimum = minimum
            Me.Maximum = maximum
        End Sub
        Public ReadOnly Property Minimum As Object
        Public ReadOnly Property Maximum As Object
    End Class

    Public Class RangeFilterState
        Public Sub New(periodName As String)
            Me.PeriodName = periodName
        End Sub
        Public Sub New(selection As RangeFilterSelection)
            Me.Selection = selection
        End Sub
        Public ReadOnly Property PeriodName As String
        Public ReadOnly Property Selection As RangeFilterSelection
    End Class

    Public Class DashboardItemState
        Public Sub New()
        End Sub
        Public Sub New(componentName As String)
            Me.ComponentName = componentName
        End Sub
        Public Property ComponentName As String
        Public Property MasterFilterValues As List(Of Object())
        Public Property DrillDownValues As List(Of Object)
        Public Property RangeFilterState As RangeFilterState
        Public Property TabPageName As String
    End Class

    Public Class DashboardParameterState
        Public Sub New()
        End Sub
        Public Sub New(parameterName As String, value As Object, type As Type)
            Me.ParameterName = parameterName
            Me.Value = value
            Me.Type = type
        End Sub
        Public Property ParameterName As String
        Public Property Value As Object
        Public Property Type As Type
    End Class

    ''' <summary>Item selections and parameter values, saved and loaded as XML.</summary>
    Public Class DashboardState
        Public ReadOnly Property Items As New List(Of DashboardItemState)
        Public ReadOnly Property Parameters As New List(Of DashboardParameterState)

        Public Function SaveToXml() As XDocument
            Return New XDocument(New XElement("DashboardState",
                New XElement("Items", Items.Select(Function(i) New XElement("Item",
                    New XAttribute("Name", If(i.ComponentName, "")),
                    If(i.TabPageName Is Nothing, Nothing, New XAttribute("TabPageName", i.TabPageName)),
                    If(i.MasterFilterValues Is Nothing, Nothing, New XElement("MasterFilterValues", i.MasterFilterValues.Select(Function(v) New XElement("Value", v.Select(Function(x) Native.DashboardXml.ValueElement("Part", x)))))),
                    If(i.DrillDownValues Is Nothing, Nothing, New XElement("DrillDownValues", i.DrillDownValues.Select(Function(x) Native.DashboardXml.ValueElement("Value", x)))),
                    If(i.RangeFilterState Is Nothing, Nothing, New XElement("RangeFilterState",
                        If(i.RangeFilterState.PeriodName Is Nothing, Nothing, New XAttribute("PeriodName", i.RangeFilterState.PeriodName)),
                        If(i.RangeFilterState.Selection Is Nothing, Nothing, {Native.DashboardXml.ValueElement("Minimum", i.RangeFilterState.Selection.Minimum), Native.DashboardXml.ValueElement("Maximum", i.RangeFilterState.Selection.Maximum)})))))),
                New XElement("Parameters", Parameters.Select(Function(p) Native.DashboardXml.ValueElement("Parameter", p.Value, New XAttribute("Name", If(p.ParameterName, "")))))))
        End Function

        Public Sub LoadFromXml(document As XDocument)
            Items.Clear()
            Parameters.Clear()
            Dim root = document?.Root
            If root Is Nothing Then Return
            For Each e In root.Elements("Items").Elements("Item")
                Dim s As New DashboardItemState(CStr(e.Attribute("Name"))) With {.TabPageName = CStr(e.Attribute("TabPageName"))}
                Dim mf = e.Element("MasterFilterValues")
                If mf IsNot Nothing Then s.MasterFilterValues = mf.Elements("Value").Select(Function(v) v.Elements("Part").Select(AddressOf Native.DashboardXml.ReadValue).ToArray()).ToList()
                Dim dd = e.Element("DrillDownValues")
                If dd IsNot Nothing Then s.DrillDownValues = dd.Elements("Value").Select(AddressOf Native.DashboardXml.ReadValue).ToList()
                Dim rf = e.Element("RangeFilterState")
                If rf IsNot Nothing Then
                    s.RangeFilterState = If(rf.Attribute("PeriodName") IsNot Nothing, New RangeFilterState(CStr(rf.Attribute("PeriodName"))),
                        New RangeFilterState(New RangeFilterSelection(Native.DashboardXml.ReadValue(rf.Element("Minimum")), Native.DashboardXml.ReadValue(rf.Element("Maximum")))))
                End If
                Items.Add(s)
            Next
            For Each e In root.Elements("Parameters").Elements("Parameter")
                Dim v = Native.DashboardXml.ReadValue(e)
                Parameters.Add(New DashboardParameterState(CStr(e.Attribute("Name")), v, v?.GetType()))
            Next
        End Sub

        Public Sub LoadFromXml(element As XElement)
            LoadFromXml(New XDocument(element))
        End Sub
    End Class
#End Region

    Public Class DataLoadingEventArgs
        Inherits EventArgs
        Public Sub New(dataSourceName As String, dataSourceComponentName As String)
            Me.DataSourceName = dataSourceName
            Me.DataSourceComponentName = dataSourceComponentName
        End Sub
        Public ReadOnly Property DataSourceName As String
        Public ReadOnly Property DataSourceComponentName As String
        Public Property Data As Object
    End Class

    Public Class DashboardImageExportOptions
        Public Property Format As DashboardExportImageFormat
        Public Property ExportFilters As Boolean
        Public Property ShowTitle As DevExpress.Utils.DefaultBoolean
    End Class

    Public Class FormatConditionBase
        ''' <summary>
        ''' Every condition reports itself valid in this stub. DevExpress format conditions work out
        ''' IsValid from their own settings.
        ''' </summary>
        Public Overridable ReadOnly Property IsValid As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

    Public Class StyleSettingsBase
    End Class
End Namespace

Namespace DevExpress.DashboardCommon.Native
    Public Interface IDashboardComponent
        Property Name As String
        Property ComponentName As String
    End Interface

    ''' <summary>
    ''' Writes and reads a dashboard as the dashboard XML the program checks: ObjectDataSource elements under DataSources,
    ''' items named by kind (Grid, Chart, TabContainer with Pages/Page) with their DataItems by DefaultId, parts naming
    ''' data items by DefaultId, Top N as TopN* attributes on the Dimension, and the LayoutTree.
    ''' </summary>
    Friend Module DashboardXml
        Private ReadOnly Skipped As New HashSet(Of String) From {"ParentContainer", "DataItemRepository", "DataSource", "CustomProperties"}

        Friend Function ValueElement(name As String, value As Object, ParamArray extra As Object()) As XElement
            Dim e As New XElement(name, extra)
            If value IsNot Nothing Then
                e.SetAttributeValue("Type", value.GetType().FullName)
                e.Value = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            End If
            Return e
        End Function

        Friend Function ReadValue(e As XElement) As Object
            If e Is Nothing OrElse e.Attribute("Type") Is Nothing Then Return Nothing
            Dim t = Type.GetType(CStr(e.Attribute("Type")))
            If t Is Nothing Then Return e.Value
            Return Convert.ChangeType(e.Value, t, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Function IsSimple(t As Type) As Boolean
            t = If(Nullable.GetUnderlyingType(t), t)
            Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(DateTime)
        End Function

        Private Function Props(t As Type) As IEnumerable(Of PropertyInfo)
            Return t.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.GetIndexParameters().Length = 0 AndAlso Not Skipped.Contains(p.Name))
        End Function

        ''' <summary>An object's element name: a dashboard item's kind (Grid, Chart, Group), Page for a tab page, else its type name.</summary>
        Private Function ElementName(t As Type) As String
            Return If(t Is GetType(DashboardTabPage), "Page", t.Name.Replace("DashboardItem", ""))
        End Function

        Private Function WriteObject(name As String, o As Object, Optional full As Boolean = False) As XElement
            Dim e As New XElement(name)
            Dim dataItem = TryCast(o, DataItem)
            If dataItem IsNot Nothing AndAlso Not full Then Return New XElement(name, New XAttribute("DefaultId", If(dataItem.UniqueId, "")))
            ' An item's data items first: listing them gives each its DefaultId, which its parts then name.
            Dim di = TryCast(o, DataDashboardItem)
            If di IsNot Nothing Then e.Add(New XElement("DataItems", di.DataItemRepository.DataItems.Select(Function(x) WriteObject(x.GetType().Name, x, True))))
            For Each p In Props(o.GetType())
                Dim v = p.GetValue(o)
                If v Is Nothing Then Continue For
                If IsSimple(p.PropertyType) Then
                    If p.CanWrite Then e.SetAttributeValue(If(p.Name = "UniqueId", "DefaultId", p.Name), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                ElseIf TypeOf v Is DimensionTopNOptions Then
                    Dim t = WriteObject(p.Name, v)
                    If CType(v, DimensionTopNOptions).Enabled Then
                        For Each a In t.Attributes().Concat(t.Elements().Attributes("DefaultId"))
                            e.SetAttributeValue("TopN" & If(a.Name.LocalName = "DefaultId", "Measure", a.Name.LocalName), a.Value)
                        Next
                    End If
                ElseIf TypeOf v Is IEnumerable AndAlso Not TypeOf v Is String Then
                    Dim list = DirectCast(v, IEnumerable).Cast(Of Object)().Where(Function(x) x IsNot Nothing AndAlso Not IsSimple(x.GetType())).ToList()
                    If list.Count > 0 Then e.Add(New XElement(If(p.Name = "TabPages", "Pages", p.Name), list.Select(Function(x) WriteObject(ElementName(x.GetType()), x))))
                ElseIf v.GetType().Namespace?.StartsWith("DevExpress.DashboardCommon") Then
                    Dim c = WriteObject(p.Name, v)
                    If v.GetType() IsNot p.PropertyType AndAlso Not TypeOf v Is DataItem Then c.SetAttributeValue("Type", v.GetType().Name)
                    e.Add(c)
                End If
            Next
            If di?.DataSource IsNot Nothing Then e.SetAttributeValue("DataSource", di.DataSource.ComponentName)
            Return e
        End Function

        ''' <summary>The dashboard type of that name or element name that fits where it stands.</summary>
        Private Function CreateInstance(name As String, baseType As Type) As Object
            Dim t = GetType(Dashboard).Assembly.GetTypes().FirstOrDefault(Function(x) x.Namespace = GetType(Dashboard).Namespace AndAlso Not x.IsAbstract AndAlso baseType.IsAssignableFrom(x) AndAlso (x.Name = name OrElse ElementName(x) = name))
            If t Is Nothing Then Return Nothing
            Return Activator.CreateInstance(t, True)
        End Function

        ''' <summary>A part read from its element; a data item named by DefaultId is the item's own.</summary>
        Private Function ReadPart(e As XElement, name As String, baseType As Type, ids As Dictionary(Of String, DataItem)) As Object
            Dim found As DataItem = Nothing
            If GetType(DataItem).IsAssignableFrom(baseType) AndAlso ids.TryGetValue(If(CStr(e.Attribute("DefaultId")), ""), found) Then Return found
            Dim x = CreateInstance(name, baseType)
            If x IsNot Nothing Then ReadInto(x, e, ids)
            Return x
        End Function

        Private Sub ReadInto(o As Object, e As XElement, ids As Dictionary(Of String, DataItem))
            For Each p In Props(o.GetType())
                If IsSimple(p.PropertyType) Then
                    Dim a = e.Attribute(If(p.Name = "UniqueId", "DefaultId", p.Name))
                    If a Is Nothing OrElse Not p.CanWrite Then Continue For
                    Dim t = If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)
                    p.SetValue(o, If(t.IsEnum, [Enum].Parse(t, a.Value), Convert.ChangeType(a.Value, t, Globalization.CultureInfo.InvariantCulture)))
                    Continue For
                End If
                Dim current = p.GetValue(o)
                If TypeOf current Is DimensionTopNOptions Then
                    Dim m = e.Attribute("TopNMeasure")
                    ReadInto(current, New XElement(p.Name, e.Attributes().Where(Function(a) a.Name.LocalName.StartsWith("TopN") AndAlso a IsNot m).Select(Function(a) New XAttribute(a.Name.LocalName.Substring(4), a.Value)),
                                                   If(m Is Nothing, Nothing, New XElement("Measure", New XAttribute("DefaultId", m.Value)))), ids)
                    Continue For
                End If
                Dim child = e.Element(If(p.Name = "TabPages", "Pages", p.Name))
                If child Is Nothing Then Continue For
                If TypeOf current Is IList Then
                    Dim list = DirectCast(current, IList)
                    Dim itemType = current.GetType().GetProperty("Item", {GetType(Integer)}).PropertyType
                    list.Clear()
                    For Each ce In child.Elements()
                        Dim x = ReadPart(ce, ce.Name.LocalName, itemType, ids)
                        If x IsNot Nothing Then list.Add(x)
                    Next
                ElseIf current IsNot Nothing AndAlso Not p.CanWrite Then
                    ReadInto(current, child, ids)
                ElseIf p.CanWrite Then
                    Dim x = ReadPart(child, If(CStr(child.Attribute("Type")), p.PropertyType.Name), p.PropertyType, ids)
                    If x IsNot Nothing Then p.SetValue(o, x)
                End If
            Next
        End Sub

        ''' <summary>The layout tree: LayoutGroup, LayoutItem, LayoutTabContainer and LayoutTabPage nodes naming their items.</summary>
        Private Function WriteLayout(n As DashboardLayoutNode) As XElement
            Dim g = TryCast(n, DashboardLayoutGroup)
            Dim e As New XElement(If(g Is Nothing, "LayoutItem", If(TypeOf n.DashboardItem Is TabContainerDashboardItem, "LayoutTabContainer", If(TypeOf n.DashboardItem Is DashboardTabPage, "LayoutTabPage", "LayoutGroup"))),
                                  If(n.DashboardItem Is Nothing, Nothing, New XAttribute("DashboardItem", If(n.DashboardItem.ComponentName, ""))),
                                  If(g Is Nothing, Nothing, New XAttribute("Orientation", g.Orientation)), New XAttribute("Weight", Convert.ToString(n.Weight, Globalization.CultureInfo.InvariantCulture)))
            If g IsNot Nothing Then e.Add(g.ChildNodes.Select(AddressOf WriteLayout))
            Return e
        End Function

        Private Function ReadLayout(e As XElement, byName As Dictionary(Of String, DashboardItem)) As DashboardLayoutNode
            Dim n As DashboardLayoutNode = If(e.Name.LocalName = "LayoutItem", CType(New DashboardLayoutItem(), DashboardLayoutNode), New DashboardLayoutGroup())
            Dim item As DashboardItem = Nothing
            If byName.TryGetValue(If(CStr(e.Attribute("DashboardItem")), ""), item) Then n.DashboardItem = item
            n.Weight = Double.Parse(If(CStr(e.Attribute("Weight")), "1"), Globalization.CultureInfo.InvariantCulture)
            Dim g = TryCast(n, DashboardLayoutGroup)
            If g IsNot Nothing Then
                g.Orientation = CType([Enum].Parse(GetType(DashboardLayoutGroupOrientation), If(CStr(e.Attribute("Orientation")), "Horizontal")), DashboardLayoutGroupOrientation)
                For Each c In e.Elements()
                    Dim child = ReadLayout(c, byName)
                    child.Parent = g
                    g.ChildNodes.Add(child)
                Next
            End If
            Return n
        End Function

        Private Function WriteItem(i As DashboardItem) As XElement
            Dim e = WriteObject(ElementName(i.GetType()), i)
            If i.ParentContainer IsNot Nothing Then e.SetAttributeValue("ParentContainer", i.ParentContainer.ComponentName)
            Return e
        End Function

        Friend Function Save(d As Dashboard) As XDocument
            Dim root As New XElement("Dashboard", New XElement("Title", New XAttribute("Text", If(d.Title.Text, "")), New XAttribute("Visible", d.Title.Visible)))
            root.Add(New XElement("CustomProperties", d.CustomProperties.All.Select(Function(p) New XElement("Property", New XAttribute("Name", p.Key), p.Value))))
            root.Add(New XElement("DataSources", d.DataSources.Select(Function(s)
                                                                         Dim o = TryCast(s, DashboardObjectDataSource)
                                                                         Return New XElement("ObjectDataSource", New XAttribute("ComponentName", If(s.ComponentName, "")), New XAttribute("Name", If(s.Name, "")),
                                                                             If(String.IsNullOrEmpty(o?.DataMember), Nothing, New XAttribute("DataMember", o.DataMember)),
                                                                             If(String.IsNullOrEmpty(o?.Filter), Nothing, New XElement("Filter", o.Filter)),
                                                                             If(o Is Nothing OrElse o.CalculatedFields.Count = 0, Nothing, New XElement("CalculatedFields", o.CalculatedFields.Select(Function(f) WriteObject("CalculatedField", f)))))
                                                                     End Function)))
            root.Add(New XElement("Parameters", d.Parameters.Select(Function(p) ValueElement("Parameter", p.Value, New XAttribute("Name", If(p.Name, "")), New XAttribute("ParameterType", p.Type.FullName), New XAttribute("Description", If(p.Description, "")), New XAttribute("Visible", p.Visible), New XAttribute("AllowMultiselect", p.AllowMultiselect)))))
            root.Add(New XElement("Items", d.Items.Where(Function(i) Not d.Groups.Contains(TryCast(i, DashboardItemGroup))).Select(AddressOf WriteItem)))
            If d.Groups.Count > 0 Then root.Add(New XElement("Groups", d.Groups.Select(AddressOf WriteItem)))
            If d.LayoutRoot IsNot Nothing Then root.Add(New XElement("LayoutTree", WriteLayout(d.LayoutRoot)))
            Return New XDocument(root)
        End Function

        Friend Sub Load(d As Dashboard, doc As XDocument)
            Dim root = doc.Root
            d.Items.Clear() : d.Groups.Clear() : d.DataSources.Clear() : d.Parameters.Clear()
            Dim title = root.Element("Title")
            If title IsNot Nothing Then
                d.Title.Text = CStr(title.Attribute("Text"))
                d.Title.Visible = CBool(If(CStr(title.Attribute("Visible")), "True"))
            End If
            For Each p In root.Elements("CustomProperties").Elements("Property")
                d.CustomProperties.SetValue(CStr(p.Attribute("Name")), p.Value)
            Next
            Dim none As New Dictionary(Of String, DataItem)
            For Each s In root.Elements("DataSources").Elements()
                Dim o As New DashboardObjectDataSource(CStr(s.Attribute("Name"))) With {.ComponentName = CStr(s.Attribute("ComponentName")), .DataMember = If(CStr(s.Attribute("DataMember")), ""), .Filter = s.Element("Filter")?.Value}
                For Each f In s.Elements("CalculatedFields").Elements()
                    o.CalculatedFields.Add(CType(ReadPart(f, "CalculatedField", GetType(CalculatedField), none), CalculatedField))
                Next
                d.DataSources.Add(o)
            Next
            For Each p In root.Elements("Parameters").Elements("Parameter")
                d.Parameters.Add(New DashboardParameter(CStr(p.Attribute("Name")), If(Type.GetType(CStr(p.Attribute("ParameterType"))), GetType(String)), ReadValue(p)) With {
                    .Description = CStr(p.Attribute("Description")), .Visible = CBool(If(CStr(p.Attribute("Visible")), "True")), .AllowMultiselect = CBool(If(CStr(p.Attribute("AllowMultiselect")), "False"))})
            Next
            Dim byName As New Dictionary(Of String, DashboardItem)
            Dim parents As New List(Of KeyValuePair(Of DashboardItem, String))
            For Each e In root.Elements("Items").Elements().Concat(root.Elements("Groups").Elements())
                Dim item = TryCast(CreateInstance(e.Name.LocalName, GetType(DashboardItem)), DashboardItem)
                If item Is Nothing Then Continue For
                ' The item's data items first, so its parts and Top N measures find them by DefaultId.
                Dim ids As New Dictionary(Of String, DataItem)(StringComparer.OrdinalIgnoreCase)
                Dim defined = e.Elements("DataItems").Elements().Select(Function(x) New KeyValuePair(Of XElement, DataItem)(x, TryCast(CreateInstance(x.Name.LocalName, GetType(DataItem)), DataItem))).Where(Function(k) k.Value IsNot Nothing).ToList()
                For Each k In defined
                    ids(If(CStr(k.Key.Attribute("DefaultId")), "")) = k.Value
                Next
                For Each k In defined
                    ReadInto(k.Value, k.Key, ids)
                Next
                ReadInto(item, e, ids)
                Dim di = TryCast(item, DataDashboardItem)
                If di IsNot Nothing AndAlso e.Attribute("DataSource") IsNot Nothing Then di.DataSource = d.DataSources.FirstOrDefault(Function(s) s.ComponentName = CStr(e.Attribute("DataSource")))
                If e.Attribute("ParentContainer") IsNot Nothing Then parents.Add(New KeyValuePair(Of DashboardItem, String)(item, CStr(e.Attribute("ParentContainer"))))
                If item.ComponentName IsNot Nothing Then byName(item.ComponentName) = item
                For Each page In If(TryCast(item, TabContainerDashboardItem)?.TabPages, Enumerable.Empty(Of DashboardTabPage)())
                    page.ParentContainer = item
                    If page.ComponentName IsNot Nothing Then byName(page.ComponentName) = page
                Next
                If e.Parent.Name.LocalName = "Groups" Then d.Groups.Add(DirectCast(item, DashboardItemGroup)) Else d.Items.Add(item)
            Next
            For Each p In parents
                Dim parent As DashboardItem = Nothing
                If byName.TryGetValue(p.Value, parent) Then p.Key.ParentContainer = parent
            Next
            Dim tree = root.Element("LayoutTree")?.Elements().FirstOrDefault()
            If tree Is Nothing Then d.RebuildLayout() Else d.LayoutRoot = CType(ReadLayout(tree, byName), DashboardLayoutGroup)
        End Sub
    End Module
End Namespace
