Namespace RDL2010
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType68
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    HueColor
    
    MIMEType
    
    Source
    
    Transparency
    
    TransparentColor
    
    Value
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType69
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    Color
    
    EndValue
    
    IndicatorImage
    
    IndicatorStyle
    
    ScaleFactor
    
    StartValue
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType7
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    Color
    
    Style
    
    Width
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType70
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    ActionInfo
    
    Angle
    
    GaugeInputValue
    
    Height
    
    Hidden
    
    IndicatorImage
    
    IndicatorStates
    
    IndicatorStyle
    
    Left
    
    MaximumValue
    
    MinimumValue
    
    ParentItem
    
    ResizeMode
    
    ScaleFactor
    
    StateDataElementName
    
    StateDataElementOutput
    
    Style
    
    ToolTip
    
    Top
    
    TransformationScope
    
    TransformationType
    
    Width
    
    ZIndex
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType71
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    ActionInfo
    
    Angle
    
    Height
    
    Hidden
    
    Left
    
    MIMEType
    
    ParentItem
    
    ResizeMode
    
    Source
    
    ToolTip
    
    Top
    
    Transparency
    
    TransparentColor
    
    Value
    
    Width
    
    ZIndex
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType72
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    ActionInfo
    
    Angle
    
    Height
    
    Hidden
    
    Left
    
    ParentItem
    
    ResizeMode
    
    Style
    
    Text
    
    TextShadowOffset
    
    ToolTip
    
    Top
    
    UseFontPercent
    
    Width
    
    ZIndex
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType73
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    ActionInfo
    
    AntiAliasing
    
    AutoLayout
    
    BackFrame
    
    Bookmark
    
    CustomProperties
    
    DataElementName
    
    DataElementOutput
    
    DataSetName
    
    DocumentMapLabel
    
    Filters
    
    GaugeImages
    
    GaugeLabels
    
    GaugeMember
    
    Height
    
    Left
    
    LinearGauges
    
    NoRowsMessage
    
    NumericIndicators
    
    PageBreak
    
    PageName
    
    RadialGauges
    
    RepeatWith
    
    ShadowIntensity
    
    SortExpressions
    
    StateIndicators
    
    Style
    
    TextAntiAliasingQuality
    
    ToolTip
    
    Top
    
    TopImage
    
    Visibility
    
    Width
    
    ZIndex
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType74
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    Height
    
    PrintBetweenSections
    
    PrintOnFirstPage
    
    PrintOnLastPage
    
    ReportItems
    
    Style
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType75
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    BottomMargin
    
    ColumnSpacing
    
    Columns
    
    InteractiveHeight
    
    InteractiveWidth
    
    LeftMargin
    
    PageFooter
    
    PageHeader
    
    PageHeight
    
    PageWidth
    
    RightMargin
    
    Style
    
    TopMargin
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType76
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    Name
    
    Value
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType77
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    ActionInfo
    
    AltReportItem
    
    Bookmark
    
    CustomData
    
    CustomProperties
    
    DataElementName
    
    DataElementOutput
    
    DocumentMapLabel
    
    Height
    
    Left
    
    RepeatWith
    
    Style
    
    ToolTip
    
    Top
    
    Type
    
    Visibility
    
    Width
    
    ZIndex
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType78
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    ActionInfo
    
    Alignment
    
    BottomMargin
    
    CellSpan
    
    CellType
    
    ImageHeight
    
    ImageWidth
    
    LeftMargin
    
    RightMargin
    
    Style
    
    SymbolHeight
    
    SymbolWidth
    
    Text
    
    ToolTip
    
    TopMargin
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType79
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    ActionInfo
    
    ChartLegendCustomItemCells
    
    ChartMarker
    
    Separator
    
    SeparatorColor
    
    Style
    
    ToolTip
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType8
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    BackgroundRepeat
    
    MIMEType
    
    Position
    
    Source
    
    TransparentColor
    
    Value
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType80
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    Chart
    
    ColSpan
    
    CustomReportItem
    
    GaugePanel
    
    Image
    
    Line
    
    Map
    
    Rectangle
    
    RowSpan
    
    Subreport
    
    Tablix
    
    Textbox
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType81
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    CustomProperties
    
    DataElementName
    
    DataElementOutput
    
    FixedData
    
    Group
    
    HideIfNoRows
    
    KeepTogether
    
    KeepWithGroup
    
    RepeatOnNewPage
    
    SortExpressions
    
    TablixHeader
    
    TablixMembers
    
    Visibility
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType82
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    ActionInfo
    
    Bookmark
    
    CustomProperties
    
    DataElementName
    
    DataElementOutput
    
    DataSetName
    
    DocumentMapLabel
    
    Filters
    
    FixedColumnHeaders
    
    FixedRowHeaders
    
    GroupsBeforeRowHeaders
    
    Height
    
    KeepTogether
    
    LayoutDirection
    
    Left
    
    NoRowsMessage
    
    OmitBorderOnPageBreak
    
    PageBreak
    
    PageName
    
    RepeatColumnHeaders
    
    RepeatRowHeaders
    
    RepeatWith
    
    SortExpressions
    
    Style
    
    TablixBody
    
    TablixColumnHierarchy
    
    TablixCorner
    
    TablixRowHierarchy
    
    ToolTip
    
    Top
    
    Visibility
    
    Width
    
    ZIndex
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType83
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    MIMEType
    
    Name
    
    TileData
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType84
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    MapTiles
    
    MaximumZoom
    
    MinimumZoom
    
    TileStyle
    
    Transparency
    
    UseSecureConnection
    
    VisibilityMode
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType85
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    BindingExpression
    
    FieldName
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType86
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    DataSetName
    
    MapFieldNames
    
    SpatialField
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType87
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    ActionInfo
    
    CenterPointOffsetX
    
    CenterPointOffsetY
    
    DataElementLabel
    
    DataElementName
    
    DataElementOutput
    
    Hidden
    
    Label
    
    LabelPlacement
    
    OffsetX
    
    OffsetY
    
    ScaleFactor
    
    ShowLabel
    
    Style
    
    ToolTip
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType88
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    EndValue
    
    StartValue
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType89
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    BucketCount
    
    DataElementName
    
    DataElementOutput
    
    DataValue
    
    DistributionType
    
    EndColor
    
    EndValue
    
    LegendName
    
    LegendText
    
    MapBuckets
    
    MiddleColor
    
    ShowInColorScale
    
    StartColor
    
    StartValue
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType9
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    BackgroundColor
    
    BackgroundGradientEndColor
    
    BackgroundGradientType
    
    BackgroundHatchType
    
    BackgroundImage
    
    Border
    
    BottomBorder
    
    Calendar
    
    Color
    
    Direction
    
    FontFamily
    
    FontSize
    
    FontStyle
    
    FontWeight
    
    Format
    
    Language
    
    LeftBorder
    
    LineHeight
    
    NumeralLanguage
    
    NumeralVariant
    
    PaddingBottom
    
    PaddingLeft
    
    PaddingRight
    
    PaddingTop
    
    RightBorder
    
    ShadowColor
    
    ShadowOffset
    
    TextAlign
    
    TextDecoration
    
    TextEffect
    
    TopBorder
    
    UnicodeBiDi
    
    VerticalAlign
    
    WritingMode
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType90
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    BucketCount
    
    DataElementName
    
    DataElementOutput
    
    DataValue
    
    DistributionType
    
    EndValue
    
    LegendName
    
    LegendText
    
    MapBuckets
    
    Palette
    
    ShowInColorScale
    
    StartValue
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType91
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    BucketCount
    
    DataElementName
    
    DataElementOutput
    
    DataValue
    
    DistributionType
    
    EndValue
    
    LegendName
    
    LegendText
    
    MapBuckets
    
    MapCustomColors
    
    ShowInColorScale
    
    StartValue
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType92
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    MIMEType
    
    ResizeMode
    
    Source
    
    TransparentColor
    
    Value
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType93
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    ActionInfo
    
    DataElementLabel
    
    DataElementName
    
    DataElementOutput
    
    Hidden
    
    Label
    
    LabelPlacement
    
    MapMarker
    
    OffsetX
    
    OffsetY
    
    Size
    
    Style
    
    ToolTip
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType94
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    BucketCount
    
    DataElementName
    
    DataElementOutput
    
    DataValue
    
    DistributionType
    
    EndSize
    
    EndValue
    
    LegendName
    
    LegendText
    
    MapBuckets
    
    StartSize
    
    StartValue
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType95
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    BucketCount
    
    DataElementName
    
    DataElementOutput
    
    DataValue
    
    DistributionType
    
    EndValue
    
    LegendName
    
    LegendText
    
    MapBuckets
    
    MapMarkers
    
    StartValue
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType96
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    Name
    
    Value
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType97
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    MapFields
    
    MapMarkerTemplate
    
    MapPolygonTemplate
    
    UseCustomCenterPointTemplate
    
    UseCustomPolygonTemplate
    
    VectorData
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType98
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    DataElementName
    
    DataElementOutput
    
    MapBindingFieldPairs
    
    MapCenterPointRules
    
    MapDataRegionName
    
    MapFieldDefinitions
    
    MapMarkerTemplate
    
    MapPolygonRules
    
    MapPolygonTemplate
    
    MapPolygons
    
    MapShapefile
    
    MapSpatialDataRegion
    
    MapSpatialDataSet
    
    MaximumZoom
    
    MinimumZoom
    
    Transparency
    
    VisibilityMode
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>  _
Public Enum ItemsChoiceType99
    
    <System.Xml.Serialization.XmlEnumAttribute("##any:")>  _
    Item
    
    MapFields
    
    MapMarkerTemplate
    
    UseCustomPointTemplate
    
    VectorData
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Enum LineTypeDataElementOutput
    
    Output
    
    NoOutput
    
    ContentsOnly
    
    Auto
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Enum MapColorPaletteRuleTypeDataElementOutput
    
    Output
    
    NoOutput
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Enum MapColorRangeRuleTypeDataElementOutput
    
    Output
    
    NoOutput
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Enum MapCustomColorRuleTypeDataElementOutput
    
    Output
    
    NoOutput
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Enum MapFieldDefinitionTypeDataType
    
    [Boolean]
    
    DateTime
    
    [Integer]
    
    Float
    
    [String]
    
    [Decimal]
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Enum MapLineLayerTypeDataElementOutput
    
    Output
    
    NoOutput
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Enum MapLineTemplateTypeDataElementOutput
    
    Output
    
    NoOutput
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Enum MapMarkerRuleTypeDataElementOutput
    
    Output
    
    NoOutput
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Enum MapMarkerTemplateTypeDataElementOutput
    
    Output
    
    NoOutput
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Enum MapPointLayerTypeDataElementOutput
    
    Output
    
    NoOutput
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Enum MapPolygonLayerTypeDataElementOutput
    
    Output
    
    NoOutput
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Enum MapPolygonTemplateTypeDataElementOutput
    
    Output
    
    NoOutput
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Enum MapSizeRuleTypeDataElementOutput
    
    Output
    
    NoOutput
End Enum
<Serializable(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Enum PageBreakTypeBreakLocation
    
    None
    
    Start
    
    [End]
    
    StartAndEnd
    
    Between
End Enum
End Namespace
