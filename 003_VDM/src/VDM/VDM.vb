' Declares enumerations only: a two-member BubbleType, plus enums in VDM.RDL2010 that
' XmlSerializer maps to the 2010/01 report definition XML namespace. Without an XmlEnumAttribute,
' the serializer writes and reads each member by its declared name, so the names, not the numbers,
' are what appear in XML. Enums marked AnonymousType:=True stand for types declared inline in that
' schema. Enums marked IncludeInSchema:=False are kept out of any exported schema; their members
' name elements, and Item stands in for any other element. Nothing here holds state or runs code,
' so all behavior comes from the attributes and the serializer.
Imports System.Xml.Serialization
Imports System.CodeDom.Compiler

Namespace VDM
Public Enum BubbleType
    ''' <summary>
    ''' User is 0 and AI is 1, so a BubbleType field that was never assigned reads as User; AI only
    ''' appears after an explicit assignment.
    ''' </summary>
    User
    AI
End Enum


End Namespace


Namespace VDM.RDL2010
''' <remarks/>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
<SerializableAttribute()> _
<XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
Public Enum FilterTypeOperator

    '''<remarks/>
    Equal

    '''<remarks/>
    [Like]

    '''<remarks/>
    NotEqual

    '''<remarks/>
    GreaterThan

    '''<remarks/>
    GreaterThanOrEqual

    '''<remarks/>
    LessThan

    '''<remarks/>
    LessThanOrEqual

    '''<remarks/>
    TopN

    '''<remarks/>
    BottomN

    '''<remarks/>
    TopPercent

    '''<remarks/>
    BottomPercent

    '''<remarks/>
    [In]

    '''<remarks/>
    Between
End Enum

End Namespace


Namespace VDM.RDL2010

    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum CustomReportItemTypeDataElementOutput
        ''' <summary>
        ''' Values follow declaration order: Output is 0, NoOutput 1, ContentsOnly 2 and Auto 3. XML
        ''' carries the names, so reordering changes only the numbers. SerializableAttribute
        ''' payloads store the numbers, though, so a reorder would change how data already stored
        ''' that way reads back.
        ''' </summary>
        Output
        NoOutput
        ContentsOnly
        Auto
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Enum EvaluationModeType
        ''' <summary>
        ''' Unlike its neighbours this type has no AnonymousType flag, so it maps to a named schema
        ''' type rather than an inline one. The brackets around Auto only escape the identifier, and
        ''' the serialized text is plain Auto. Auto is 0, so an unset field means Auto.
        ''' </summary>
        [Auto]
        Constant
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum DataSetTypeAccentSensitivity
        ''' <summary>
        ''' The members are written as the words True, False and Auto; the brackets only let VB
        ''' keywords serve as names. The numbers do not follow Boolean conversion: [True] is 0 and
        ''' [False] is 1, while CInt(True) is -1, so casting a Boolean to this enum gives a value
        ''' that matches no member.
        ''' </summary>
        [True]
        [False]
        Auto
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum DataSetTypeCaseSensitivity
        ''' <summary>
        ''' This type has the same three members at the same numbers as the accent setting, but the
        ''' two are distinct types. Passing one where the other is expected needs an explicit cast,
        ''' which maps by number, so 2 stays Auto.
        ''' </summary>
        [True]
        [False]
        Auto
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum DataSetTypeInterpretSubtotalsAsDetails
        [True]
        [False]
        Auto
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum DataSetTypeKanatypeSensitivity
        [True]
        [False]
        Auto
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum DataSetTypeWidthSensitivity
        ''' <summary>
        ''' As with the other DataSet sensitivity enums, an unset field holds 0, which is [True],
        ''' not Auto. A value meant to defer to automatic behavior has to be assigned Auto (2)
        ''' explicitly.
        ''' </summary>
        [True]
        [False]
        Auto
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum BackgroundImageTypeSource
        ''' <summary>
        ''' External is 0, Embedded 1 and Database 2. ImageTypeSource further down has the same
        ''' names in the same order, so a numeric cast between the two keeps the meaning.
        ''' </summary>
        External
        Embedded
        Database
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum ChartDataPointTypeDataElementOutput
        ''' <summary>
        ''' This enum has only three members, 0 to 2. Casting Auto (3) from one of the four-member
        ''' DataElementOutput enums into it yields a value with no name. XmlSerializer then throws
        ''' InvalidOperationException when writing it, because there is no text to emit.
        ''' </summary>
        Output
        NoOutput
        ContentsOnly
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum ChartDerivedSeriesTypeDerivedSeriesFormula
        ''' <summary>
        ''' XML text must match these names exactly, case included. A document holding movingaverage
        ''' instead of MovingAverage fails to deserialize with InvalidOperationException rather than
        ''' falling back to a default.
        ''' </summary>
        BollingerBands
        MovingAverage
        ExponentialMovingAverage
        TriangularMovingAverage
        WeightedMovingAverage
        ''' <summary>
        ''' MACD and TRIX keep their capitals in XML. By position, MACD is 5 and TRIX is 12,
        ''' counting from BollingerBands at 0.
        ''' </summary>
        MACD
        DetrendedPriceOscillator
        Envelopes
        Performance
        RateOfChange
        RelativeStrengthIndex
        StandardDeviation
        TRIX
        Mean
        Median
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum ChartLegendColumnTypeColumnType
        ''' <summary>
        ''' Text 0 and SeriesSymbol 1 match the first two members of the legend cell type enum
        ''' below, which adds Image as 2. A cast from this enum into that one keeps the meaning; the
        ''' reverse leaves Image (2) without a name.
        ''' </summary>
        Text
        SeriesSymbol
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum ChartLegendCustomItemCellTypeCellType
        Text
        SeriesSymbol
        Image
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum ChartMemberTypeDataElementOutput
        Output
        NoOutput
        ContentsOnly
        Auto
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum ChartTypeDataElementOutput
        Output
        NoOutput
        ContentsOnly
        Auto
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum GaugeInputValueTypeDataElementOutput
        ''' <summary>
        ''' Only Output and NoOutput exist here. Values 2 and 3, which mean ContentsOnly and Auto in
        ''' the wider DataElementOutput enums, have no name in this type and cannot be serialized.
        ''' </summary>
        Output
        NoOutput
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum GaugePanelTypeDataElementOutput
        Output
        NoOutput
        ContentsOnly
        Auto
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum GroupTypeDataElementOutput
        ''' <summary>
        ''' This enum lacks Auto, so a fresh field is Output (0), and ContentsOnly (2) is the
        ''' highest defined value.
        ''' </summary>
        Output
        NoOutput
        ContentsOnly
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum ImageTypeDataElementOutput
        Output
        NoOutput
        ContentsOnly
        Auto
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum ImageTypeSizing
        ''' <summary>
        ''' AutoSize is 0 and is therefore the value of a fresh field; Fit is 1, FitProportional 2
        ''' and Clip 3.
        ''' </summary>
        AutoSize
        Fit
        FitProportional
        Clip
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)> _
    Public Enum ImageTypeSource
        External
        Embedded
        Database
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemChoiceType
        ''' <summary>
        ''' XmlEnumAttribute replaces the serialized text of Item with ##any:, which XmlSerializer
        ''' uses to stand for any element not named by another member. Source and Value keep their
        ''' own names. Item is 0, so an entry left at its default claims the any-element case.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        Source
        Value
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType
        ''' <summary>
        ''' ConnectString, DataProvider, IntegratedSecurity and Prompt are 1 to 4. The same number
        ''' means different names in other choice enums: 2 is DataProvider here but
        ''' DataElementOutput in ItemsChoiceType100.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        ConnectString
        DataProvider
        IntegratedSecurity
        Prompt
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType1
        ''' <summary>
        ''' Timeout is 5. Inserting a member ahead of it would make it 6 and shift every later
        ''' value, which changes any stored numeric form while leaving the XML text unchanged.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        CommandText
        CommandType
        DataSourceName
        QueryParameters
        Timeout
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType10
        ''' <summary>
        ''' Only the any-element case, Omit and Value are distinguishable here, at 0, 1 and 2.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        Omit
        Value
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType100
        ''' <summary>
        ''' Counting from Item at 0, DataElementName is 1, MapShapefile 9 and VisibilityMode 15.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        DataElementName
        DataElementOutput
        MapBindingFieldPairs
        MapDataRegionName
        MapFieldDefinitions
        MapMarkerTemplate
        MapPointRules
        MapPoints
        MapShapefile
        MapSpatialDataRegion
        MapSpatialDataSet
        MaximumZoom
        MinimumZoom
        Transparency
        VisibilityMode
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType101
        ''' <summary>
        ''' Members such as Style and ToolTip also appear in other choice enums, but each belongs to
        ''' its own type with its own number. Style is 9 here, counting from Item at 0, so a name
        ''' match does not make the types interchangeable.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        ActionInfo
        DataElementLabel
        DataElementName
        DataElementOutput
        Hidden
        Label
        LabelPlacement
        OffsetX
        OffsetY
        Style
        ToolTip
        Width
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType102
        <XmlEnumAttribute("##any:")> _
        Item
        MapFields
        MapLineTemplate
        UseCustomLineTemplate
        VectorData
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType103
        ''' <summary>
        ''' Three line members take the place of ItemsChoiceType100's three point members at
        ''' positions 6 to 8. As a result, the shared members keep the same numbers in both types:
        ''' MapShapefile is 9 and VisibilityMode 15 in each.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        DataElementName
        DataElementOutput
        MapBindingFieldPairs
        MapDataRegionName
        MapFieldDefinitions
        MapLineRules
        MapLineTemplate
        MapLines
        MapShapefile
        MapSpatialDataRegion
        MapSpatialDataSet
        MaximumZoom
        MinimumZoom
        Transparency
        VisibilityMode
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType104
        ''' <summary>
        ''' Unit is 3 here but 2 in ItemsChoiceType105, because Left and Top precede it here, while
        ''' only Height does there.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        Left
        Top
        Unit
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType105
        <XmlEnumAttribute("##any:")> _
        Item
        Height
        Unit
        Width
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType106
        ''' <summary>
        ''' Caption is 1, Style 2, TitleSeparator 3 and TitleSeparatorColor 4, counting from Item at
        ''' 0.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        Caption
        Style
        TitleSeparator
        TitleSeparatorColor
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType107
        ''' <summary>
        ''' This enum has twenty-one members after Item, ending with ZIndex at 21. A value above 21
        ''' cast into this type has no name and cannot be serialized.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        ActionInfo
        AutoFitTextDisabled
        BottomMargin
        DockOutsideViewport
        EquallySpacedItems
        Hidden
        InterlacedRows
        InterlacedRowsColor
        Layout
        LeftMargin
        MapLegendTitle
        MapLocation
        MapSize
        MinFontSize
        Position
        RightMargin
        Style
        TextWrapThreshold
        ToolTip
        TopMargin
        ZIndex
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType108
        ''' <summary>
        ''' ZIndex is 16 here, compared with 21 in ItemsChoiceType107, so code that switches on
        ''' numbers must use the matching type.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        ActionInfo
        Angle
        BottomMargin
        DockOutsideViewport
        Hidden
        LeftMargin
        MapLocation
        MapSize
        Position
        RightMargin
        Style
        Text
        TextShadowOffset
        ToolTip
        TopMargin
        ZIndex
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType109
        <XmlEnumAttribute("##any:")> _
        Item
        CenterX
        CenterY
        Zoom
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType11
        ''' <summary>
        ''' BookmarkLink, Drillthrough and Hyperlink are 1 to 3, and an unset entry (0) again means
        ''' the any-element case.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        BookmarkLink
        Drillthrough
        Hyperlink
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType110
        <XmlEnumAttribute("##any:")> _
        Item
        LayerName
        MapBindingFieldPairs
        Zoom
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType111
        ''' <summary>
        ''' The maximum pair comes before the minimum pair: MaximumX is 1 and MinimumY is 4.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        MaximumX
        MaximumY
        MinimumX
        MinimumY
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType112
        <XmlEnumAttribute("##any:")> _
        Item
        Hidden
        Interval
        LabelPosition
        ShowLabels
        Style
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType113
        ''' <summary>
        ''' This is the largest choice enum here, with twenty-three members after Item; ZIndex is 23
        ''' and Style is 21.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        BottomMargin
        ContentMargin
        GridUnderContent
        LeftMargin
        MapCoordinateSystem
        MapCustomView
        MapDataBoundView
        MapElementView
        MapLimits
        MapLocation
        MapMeridians
        MapParallels
        MapProjection
        MapSize
        MaximumZoom
        MinimumZoom
        ProjectionCenterX
        ProjectionCenterY
        RightMargin
        SimplificationResolution
        Style
        TopMargin
        ZIndex
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType114
        ''' <summary>
        ''' ScaleBorderColor is 10 and ScaleColor 11, so Style moves to 12 and ZIndex ends at 15.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        ActionInfo
        BottomMargin
        DockOutsideViewport
        Hidden
        LeftMargin
        MapLocation
        MapSize
        Position
        RightMargin
        ScaleBorderColor
        ScaleColor
        Style
        ToolTip
        TopMargin
        ZIndex
    End Enum


    ''' <remarks/>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    <SerializableAttribute()> _
    <XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType115
        ''' <summary>
        ''' The extra label and colour members push the shared ones higher: Style is 19 here against
        ''' 12 in ItemsChoiceType114, and ZIndex is 23.
        ''' </summary>
        <XmlEnumAttribute("##any:")> _
        Item
        ActionInfo
        BottomMargin
        ColorBarBorderColor
        DockOutsideViewport
        Hidden
        HideEndLabels
        LabelBehavior
        LabelFormat
        LabelInterval
        LabelPlacement
        LeftMargin
        MapColorScaleTitle
        MapLocation
        MapSize
        NoDataText
        Position
        RangeGapColor
        RightMargin
        Style
        TickMarkLength
        ToolTip
        TopMargin
        ZIndex
    End Enum

End Namespace
