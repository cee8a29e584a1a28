' Schema classes and choice lists of the 2010/01 report definition that the RDL2010 files of all three versions name.
' Choice lists take their members from the elements of the Items they tag; the classes keep every child element and
' attribute as read, so a layout read and written again loses nothing.
Imports System.Xml
Imports System.Xml.Serialization

Namespace RDL2010

    ''' <summary>
    ''' Holds the namespace as a constant so it can appear inside attribute arguments, which accept
    ''' only constant expressions.
    ''' </summary>
    Friend NotInheritable Class RdlNs
        ''' <summary>
        ''' Every type here names this in XmlType, so the serializer reads and writes their elements
        ''' only in this namespace; a child element in any other namespace is not matched to a typed
        ''' member.
        ''' </summary>
        Public Const Uri As String = "http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition"
    End Class

    ''' <summary>Holds the content of an element whose parts no caller reads one by one.</summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public MustInherit Class RdlElement
        ''' <summary>
        ''' Collects each child element that no typed member of the concrete class maps, in document
        ''' order, and writes them back on serialization, which keeps unread content intact.
        ''' </summary>
        <XmlAnyElement()> Public Property Items As XmlElement()
        ''' <summary>
        ''' Does the same for attributes that no member maps.
        ''' </summary>
        <XmlAnyAttribute()> Public Property AnyAttr As XmlAttribute()
    End Class

    ''' <summary>
    ''' Like every class from here to MapSpatialDataSetType, it declares no members. Its element's
    ''' children and attributes therefore land wholly in Items and AnyAttr, and the class name
    ''' becomes the XML type name in the report namespace.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class ActionType
        Inherits RdlElement
    End Class

    ''' <summary>
    ''' None of a chart's children are typed, so code that needs one searches Items by LocalName and
    ''' NamespaceURI rather than reading a property.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class ChartType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class CellContentsType
        Inherits RdlElement
    End Class

    ''' <summary>
    ''' Names and values inside custom properties are likewise reached only through the raw nodes in
    ''' Items.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class CustomPropertiesType
        Inherits RdlElement
    End Class

    ''' <summary>
    ''' A data set's children are not typed either; they survive a read and write through Items.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class DataSetType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class PageType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class StyleType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class ParametersType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class RadialGaugeType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class TablixCornerCellType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class TablixHeaderType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class TopImageType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class GaugeTickMarksType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class StateIndicatorsType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class ChartDataLabelType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class ChartElementPositionType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class ChartSeriesType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class CustomDataType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class ImageType
        Inherits RdlElement
    End Class

    ''' <summary>
    ''' A textbox's content is reached the same way as a chart's, through the raw nodes in Items,
    ''' and writing it back reproduces those nodes as read.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class TextboxType
        Inherits RdlElement
    End Class

    ''' <summary>
    ''' The map types that follow keep the same empty shape. Adding a typed property to one moves
    ''' that child out of Items, so code reading it from Items would then miss it.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapBorderSkinType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapColorScaleType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapDistanceScaleType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapBindingFieldPairsType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapCustomColorsType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapCustomViewType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapDataBoundViewType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapElementViewType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapFieldDefinitionsType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapGridLinesType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapLimitsType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapLineLayerType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapLocationType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapMarkerTemplateType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapPointLayerType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapPointRulesType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapPolygonType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapShapefileType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapSizeRuleType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapSizeType
        Inherits RdlElement
    End Class

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapSpatialDataRegionType
        Inherits RdlElement
    End Class

    ''' <summary>
    ''' This is the last of the member-less element classes.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class MapSpatialDataSetType
        Inherits RdlElement
    End Class

    ''' <summary>
    ''' Sort expressions themselves stay raw like any RdlElement; the class also carries the shared
    ''' helper that gathers them from lists.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class SortExpressionType
        Inherits RdlElement

        ''' <summary>The sort expressions of every list, in list order; lists without any add none.</summary>
        Friend Shared Function GetSortExpressions(lists As ListType()) As List(Of SortExpressionType)
            ' A new list is built on each call, so callers may change it without touching the
            ' lists' arrays, though the entries are the same objects.
            Dim result As New List(Of SortExpressionType)
            ' Passing Nothing for lists itself throws, since For Each does not guard against it;
            ' Nothing entries inside the array are allowed.
            For Each l In lists
                ' Any missing link skips that list: a Nothing list, no SortExpressions child or no
                ' array. For lists A with two expressions, Nothing, and B with one, the result is
                ' A1, A2, B1.
                If l?.SortExpressions?.SortExpression IsNot Nothing Then result.AddRange(l.SortExpressions.SortExpression)
            Next
            ' Empty input, or lists without sort expressions, give an empty list rather than
            ' Nothing.
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Unlike the element classes, it does not inherit RdlElement; its only member is the typed
    ''' array below.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class SortExpressionsType
        ''' <summary>
        ''' XmlElement with a name on an array makes each repeated SortExpression child one entry,
        ''' with no extra wrapping element between them and SortExpressions.
        ''' </summary>
        <XmlElement("SortExpression")> Public Property SortExpression As SortExpressionType()
    End Class

    ''' <summary>
    ''' It derives from RdlElement but adds one typed member, so it is the one element class here
    ''' whose children are split between a property and Items.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri)>
    Public Class ListType
        Inherits RdlElement
        ''' <summary>
        ''' Typed, so the serializer maps the SortExpressions child here rather than into Items;
        ''' every other child of the list still goes to Items.
        ''' </summary>
        Public Property SortExpressions As SortExpressionsType
    End Class

    Partial Public Class ActionInfoType
        ''' <summary>
        ''' Friend fields are outside what XmlSerializer reads or writes, so this list never reaches
        ''' the layout XML and lives only in memory.
        ''' </summary>
        Friend _SortExpressions As List(Of SortExpressionType)
    End Class

    ''' <summary>
    ''' IncludeInSchema:=False keeps the choice lists out of generated schemas. Their member names
    ''' must equal the element local names they stand for, since the serializer matches by name.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType27
        ''' <summary>
        ''' Marks the entry for an element taken in by the wildcard, one that no other member names.
        ''' As the first member its value is 0, the default for a new choice array entry.
        ''' </summary>
        <XmlEnum("##any:")> Item
    End Enum

    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType12
        <XmlEnum("##any:")> Item
        Hidden
        ToggleItem
    End Enum
    ''' <summary>
    ''' Members after Item are in alphabetical order. Inserting one renumbers all later members, so
    ''' anything that keeps the numeric value instead of the name would change meaning.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType13
        <XmlEnum("##any:")> Item
        ActionInfo
        Bookmark
        CustomProperties
        DataElementName
        DataElementOutput
        DocumentMapLabel
        Height
        ''' <summary>
        ''' Names such as Left, Top and Width recur in many lists; each enum is its own scope, so
        ''' they do not clash.
        ''' </summary>
        Left
        RepeatWith
        Style
        ToolTip
        Top
        Visibility
        Width
        ZIndex
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType14
        <XmlEnum("##any:")> Item
        BreakLocation
        Disabled
        ResetPageNumber
    End Enum
    ''' <summary>
    ''' Holds every member of ItemsChoiceType13 plus KeepTogether, LinkToChild,
    ''' OmitBorderOnPageBreak, PageBreak, PageName and ReportItems.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType15
        <XmlEnum("##any:")> Item
        ActionInfo
        Bookmark
        CustomProperties
        DataElementName
        DataElementOutput
        DocumentMapLabel
        Height
        KeepTogether
        Left
        LinkToChild
        OmitBorderOnPageBreak
        PageBreak
        PageName
        RepeatWith
        ReportItems
        Style
        ToolTip
        Top
        Visibility
        Width
        ZIndex
    End Enum
    ''' <summary>
    ''' Holds every member of ItemsChoiceType13 plus KeepTogether, MergeTransactions, NoRowsMessage,
    ''' OmitBorderOnPageBreak, Parameters and ReportName.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType21
        <XmlEnum("##any:")> Item
        ActionInfo
        Bookmark
        CustomProperties
        DataElementName
        DataElementOutput
        DocumentMapLabel
        Height
        KeepTogether
        Left
        MergeTransactions
        NoRowsMessage
        OmitBorderOnPageBreak
        Parameters
        RepeatWith
        ReportName
        Style
        ToolTip
        Top
        Visibility
        Width
        ZIndex
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType22
        <XmlEnum("##any:")> Item
        DataElementName
        DataElementOutput
        DocumentMapLabel
        DomainScope
        Filters
        GroupExpressions
        PageBreak
        PageName
        Parent
        ReGroupExpressions
        Variables
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType25
        <XmlEnum("##any:")> Item
        Size
        Style
        Type
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType26
        <XmlEnum("##any:")> Item
        ActionInfo
        Hidden
        LegendText
        ToolTip
    End Enum
    ''' <summary>
    ''' Each direction is its own member because each is its own element name; the values run 0 to 8
    ''' in sequence and are not meant to be combined.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType28
        <XmlEnum("##any:")> Item
        Down
        DownLeft
        DownRight
        Left
        Right
        Up
        UpLeft
        UpRight
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType29
        <XmlEnum("##any:")> Item
        ''' <summary>
        ''' The capital S matches the element name exactly; changing the spelling would stop that
        ''' element from mapping to this member.
        ''' </summary>
        AllowOutSidePlotArea
        CalloutBackColor
        CalloutLineAnchor
        CalloutLineColor
        CalloutLineStyle
        CalloutLineWidth
        CalloutStyle
        ChartNoMoveDirections
        Disabled
        MarkerOverlapping
        MaxMovingDistance
        MinMovingDistance
        ShowOverlapped
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType41
        <XmlEnum("##any:")> Item
        ActionInfo
        ColumnType
        MaximumWidth
        MinimumWidth
        SeriesSymbolHeight
        SeriesSymbolWidth
        Style
        ToolTip
        Value
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType42
        <XmlEnum("##any:")> Item
        AutoFitTextDisabled
        ChartElementPosition
        ChartLegendColumns
        ChartLegendTitle
        ColumnSeparator
        ColumnSeparatorColor
        ColumnSpacing
        DockOutsideChartArea
        DockToChartArea
        EquallySpacedItems
        HeaderSeparator
        HeaderSeparatorColor
        Hidden
        InterlacedRows
        InterlacedRowsColor
        Layout
        MaxAutoSize
        MinFontSize
        Position
        Reversed
        Style
        TextWrapThreshold
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType43
        <XmlEnum("##any:")> Item
        ActionInfo
        Caption
        ChartElementPosition
        DockOffset
        DockOutsideChartArea
        DockToChartArea
        Hidden
        Position
        Style
        TextOrientation
        ToolTip
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType45
        <XmlEnum("##any:")> Item
        ClipImage
        HueColor
        MIMEType
        Source
        Transparency
        TransparentColor
        Value
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType46
        <XmlEnum("##any:")> Item
        FrameBackground
        FrameImage
        FrameShape
        FrameStyle
        FrameWidth
        GlassEffect
        Style
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType48
        <XmlEnum("##any:")> Item
        AddConstant
        DataElementName
        DataElementOutput
        Formula
        MaxPercent
        MinPercent
        Multiplier
        Value
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType49
        <XmlEnum("##any:")> Item
        ActionInfo
        BackgroundGradientType
        DistanceFromScale
        EndValue
        EndWidth
        Hidden
        InRangeBarPointerColor
        InRangeLabelColor
        InRangeTickMarksColor
        Placement
        StartValue
        StartWidth
        Style
        ToolTip
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType50
        <XmlEnum("##any:")> Item
        AllowUpsideDown
        DistanceFromScale
        FontAngle
        Hidden
        Interval
        IntervalOffset
        Placement
        ''' <summary>
        ''' This name is plural here but singular, RotateLabel, in ItemsChoiceType53 and 54; each
        ''' must stay as its element spells it.
        ''' </summary>
        RotateLabels
        ShowEndLabels
        Style
        UseFontPercent
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType52
        <XmlEnum("##any:")> Item
        DistanceFromScale
        EnableGradient
        GradientDensity
        Hidden
        Length
        Placement
        Shape
        Style
        TickMarkImage
        Width
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType53
        <XmlEnum("##any:")> Item
        AllowUpsideDown
        DistanceFromScale
        FontAngle
        Hidden
        Placement
        RotateLabel
        Style
        Text
        TickMarkStyle
        UseFontPercent
        Value
    End Enum
    ''' <summary>
    ''' ItemsChoiceType53 without Hidden, TickMarkStyle and Value.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType54
        <XmlEnum("##any:")> Item
        AllowUpsideDown
        DistanceFromScale
        FontAngle
        Placement
        RotateLabel
        Style
        Text
        UseFontPercent
    End Enum
    ''' <summary>
    ''' ItemsChoiceType52 plus Enable, Location and PinLabel.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType55
        <XmlEnum("##any:")> Item
        DistanceFromScale
        Enable
        EnableGradient
        GradientDensity
        Hidden
        Length
        Location
        PinLabel
        Placement
        Shape
        Style
        TickMarkImage
        Width
    End Enum
    ''' <summary>
    ''' Shares HueColor, MIMEType, Source, Transparency, TransparentColor and Value with
    ''' ItemsChoiceType45, but has OffsetX and OffsetY where that list has ClipImage.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType56
        <XmlEnum("##any:")> Item
        HueColor
        MIMEType
        OffsetX
        OffsetY
        Source
        Transparency
        TransparentColor
        Value
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType62
        <XmlEnum("##any:")> Item
        BulbOffset
        BulbSize
        Style
        ThermometerStyle
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType63
        <XmlEnum("##any:")> Item
        ActionInfo
        BarStart
        DistanceFromScale
        GaugeInputValue
        Hidden
        MarkerLength
        MarkerStyle
        Placement
        PointerImage
        SnappingEnabled
        SnappingInterval
        Style
        Thermometer
        ToolTip
        Type
        Width
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType64
        <XmlEnum("##any:")> Item
        ActionInfo
        CustomLabels
        EndMargin
        GaugeMajorTickMarks
        GaugeMinorTickMarks
        GaugePointers
        Hidden
        Interval
        IntervalOffset
        Logarithmic
        LogarithmicBase
        MaximumPin
        MaximumValue
        MinimumPin
        MinimumValue
        Multiplier
        Position
        Reversed
        ScaleLabels
        ScaleRanges
        StartMargin
        Style
        TickMarksOnTop
        ToolTip
        Width
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType65
        <XmlEnum("##any:")> Item
        ActionInfo
        AspectRatio
        BackFrame
        ClipContent
        GaugeScales
        Height
        Hidden
        Left
        Orientation
        ParentItem
        ToolTip
        Top
        TopImage
        Width
        ZIndex
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType66
        <XmlEnum("##any:")> Item
        DecimalDigitColor
        DigitColor
        EndValue
        StartValue
    End Enum
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType67
        <XmlEnum("##any:")> Item
        ActionInfo
        DecimalDigitColor
        DecimalDigits
        DigitColor
        Digits
        GaugeInputValue
        Height
        Hidden
        IndicatorStyle
        LedDimColor
        Left
        MaximumValue
        MinimumValue
        Multiplier
        NumericIndicatorRanges
        OffString
        OutOfRangeString
        ParentItem
        ResizeMode
        SeparatorColor
        SeparatorWidth
        ShowDecimalPoint
        ShowLeadingZeros
        ShowSign
        SnappingEnabled
        SnappingInterval
        Style
        ToolTip
        Top
        UseFontPercent
        Width
        ZIndex
    End Enum
    ''' <summary>
    ''' Holds every member of ItemsChoiceType13 plus AntiAliasing, the Map and Maximum members,
    ''' PageBreak, PageName, ShadowIntensity, TextAntiAliasingQuality and TileLanguage.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:=RdlNs.Uri, IncludeInSchema:=False)>
    Public Enum ItemsChoiceType116
        <XmlEnum("##any:")> Item
        ActionInfo
        AntiAliasing
        Bookmark
        CustomProperties
        DataElementName
        DataElementOutput
        DocumentMapLabel
        Height
        Left
        MapBorderSkin
        MapColorScale
        MapDataRegions
        MapDistanceScale
        MapLayers
        MapLegends
        MapTitles
        MapViewport
        MaximumSpatialElementCount
        MaximumTotalPointCount
        PageBreak
        PageName
        RepeatWith
        ShadowIntensity
        Style
        TextAntiAliasingQuality
        TileLanguage
        ToolTip
        Top
        Visibility
        Width
        ZIndex
    End Enum

End Namespace
