' Enumerations that XmlSerializer uses to read and write report definition XML in the 2010/01
' report definition namespace. The ItemsChoiceType enums hold no report data: each value says
' which XML element an item stands for, so the serializer knows which tag to write back. The other
' enums mirror value lists declared inline in the schema and are written as their member names.
' The XML carries names, not numbers, so the numeric values matter only in memory, or wherever
' code stores, casts or compares them as integers.
Namespace VDM.RDL2010

    ''' <summary>
    ''' IncludeInSchema:=False keeps this enum out of any schema exported from these types, because
    ''' it only steers serialization. It differs from ItemsChoiceType93 in having
    ''' CenterPointOffsetX, CenterPointOffsetY, ScaleFactor and ShowLabel where 93 has MapMarker and
    ''' Size.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum ItemsChoiceType87
        ''' <summary>
        ''' Item is bound to the ##any: token, which is how XmlSerializer names an element matched
        ''' by a schema wildcard rather than by a listed name. Item is 0 in every ItemsChoiceType
        ''' enum here, so a choice value left at its default points at the wildcard, not at a named
        ''' element.
        ''' </summary>
        <Global.System.Xml.Serialization.XmlEnumAttribute("##any:")>
        Item = 0
        ''' <summary>
        ''' After Item the members run in alphabetical order, so each number depends on which names
        ''' come before it. Inserting a name renumbers everything after it, which only matters where
        ''' these values are kept or compared as integers.
        ''' </summary>
        ActionInfo = 1
        CenterPointOffsetX = 2
        CenterPointOffsetY = 3
        DataElementLabel = 4
        DataElementName = 5
        DataElementOutput = 6
        Hidden = 7
        Label = 8
        LabelPlacement = 9
        OffsetX = 10
        OffsetY = 11
        ScaleFactor = 12
        ShowLabel = 13
        Style = 14
        ToolTip = 15
    End Enum

    ''' <summary>
    ''' Only two named choices, the two ends of a range. Alphabetical order makes EndValue 1 and
    ''' StartValue 2, so the numbers say nothing about which end comes first.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>
    Public Enum ItemsChoiceType88
        <Global.System.Xml.Serialization.XmlEnumAttribute("##any:")>
        Item = 0
        EndValue = 1
        StartValue = 2
    End Enum

    ''' <summary>
    ''' One of five related choice sets (89, 90, 91, 94, 95). All five share BucketCount,
    ''' DataElementName, DataElementOutput, DataValue, DistributionType, EndValue, LegendName,
    ''' LegendText, MapBuckets and StartValue. This one adds StartColor, MiddleColor, EndColor and
    ''' ShowInColorScale.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>
    Public Enum ItemsChoiceType89
        <Global.System.Xml.Serialization.XmlEnumAttribute("##any:")>
        Item = 0
        BucketCount = 1
        DataElementName = 2
        DataElementOutput = 3
        DataValue = 4
        DistributionType = 5
        ''' <summary>
        ''' Shared names do not keep the same numbers across the family. EndValue is 7 here and in
        ''' 94 but 6 in 90, 91 and 95. MapBuckets is 10 here but 9 in 90. Map between these enums by
        ''' name, never by cast.
        ''' </summary>
        EndColor = 6
        EndValue = 7
        LegendName = 8
        LegendText = 9
        MapBuckets = 10
        MiddleColor = 11
        ShowInColorScale = 12
        StartColor = 13
        StartValue = 14
    End Enum

    ''' <summary>
    ''' Choice set in which every named member is a single style setting. Border (6) is its own
    ''' choice, separate from the per-side entries, which have their own values: TopBorder 31,
    ''' BottomBorder 7, LeftBorder 17 and RightBorder 25.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum ItemsChoiceType9
        <Global.System.Xml.Serialization.XmlEnumAttribute("##any:")>
        Item = 0
        BackgroundColor = 1
        BackgroundGradientEndColor = 2
        BackgroundGradientType = 3
        BackgroundHatchType = 4
        BackgroundImage = 5
        Border = 6
        BottomBorder = 7
        Calendar = 8
        Color = 9
        Direction = 10
        FontFamily = 11
        FontSize = 12
        FontStyle = 13
        FontWeight = 14
        Format = 15
        Language = 16
        LeftBorder = 17
        LineHeight = 18
        NumeralLanguage = 19
        NumeralVariant = 20
        PaddingBottom = 21
        PaddingLeft = 22
        PaddingRight = 23
        PaddingTop = 24
        RightBorder = 25
        ShadowColor = 26
        ShadowOffset = 27
        TextAlign = 28
        TextDecoration = 29
        TextEffect = 30
        TopBorder = 31
        UnicodeBiDi = 32
        VerticalAlign = 33
        WritingMode = 34
    End Enum

    ''' <summary>
    ''' Like ItemsChoiceType89, but a single Palette choice replaces the three color choices. That
    ''' pulls EndValue down to 6 and StartValue to 12.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>
    Public Enum ItemsChoiceType90
        <Global.System.Xml.Serialization.XmlEnumAttribute("##any:")>
        Item = 0
        BucketCount = 1
        DataElementName = 2
        DataElementOutput = 3
        DataValue = 4
        DistributionType = 5
        EndValue = 6
        LegendName = 7
        LegendText = 8
        MapBuckets = 9
        Palette = 10
        ShowInColorScale = 11
        StartValue = 12
    End Enum

    ''' <summary>
    ''' Same as ItemsChoiceType90 except that value 10 is MapCustomColors instead of Palette. Every
    ''' other name has the same number in both enums, so only that entry tells them apart.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum ItemsChoiceType91
        <Global.System.Xml.Serialization.XmlEnumAttribute("##any:")>
        Item = 0
        BucketCount = 1
        DataElementName = 2
        DataElementOutput = 3
        DataValue = 4
        DistributionType = 5
        EndValue = 6
        LegendName = 7
        LegendText = 8
        MapBuckets = 9
        MapCustomColors = 10
        ShowInColorScale = 11
        StartValue = 12
    End Enum

    ''' <summary>
    ''' Choice set for image-like content, with MIMEType, ResizeMode, Source, TransparentColor and
    ''' Value numbered 1 to 5 in alphabetical order.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>
    Public Enum ItemsChoiceType92
        <Global.System.Xml.Serialization.XmlEnumAttribute("##any:")>
        Item = 0
        MIMEType = 1
        ResizeMode = 2
        Source = 3
        TransparentColor = 4
        Value = 5
    End Enum

    ''' <summary>
    ''' Counterpart of ItemsChoiceType87 (see there for the differing names). The shared names
    ''' shift: Hidden is 5 here and 7 there, and Style is 12 here and 14 there.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>
    Public Enum ItemsChoiceType93
        <Global.System.Xml.Serialization.XmlEnumAttribute("##any:")>
        Item = 0
        ActionInfo = 1
        DataElementLabel = 2
        DataElementName = 3
        DataElementOutput = 4
        Hidden = 5
        Label = 6
        LabelPlacement = 7
        MapMarker = 8
        OffsetX = 9
        OffsetY = 10
        Size = 11
        Style = 12
        ToolTip = 13
    End Enum

    ''' <summary>
    ''' Size member of the ItemsChoiceType89 family. StartSize and EndSize take the place of the
    ''' color choices, and there is no ShowInColorScale entry, so StartValue ends the list at 12.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>
    Public Enum ItemsChoiceType94
        <Global.System.Xml.Serialization.XmlEnumAttribute("##any:")>
        Item = 0
        BucketCount = 1
        DataElementName = 2
        DataElementOutput = 3
        DataValue = 4
        DistributionType = 5
        EndSize = 6
        EndValue = 7
        LegendName = 8
        LegendText = 9
        MapBuckets = 10
        StartSize = 11
        StartValue = 12
    End Enum

    ''' <summary>
    ''' Marker member of the same family, with a single MapMarkers choice and no ShowInColorScale.
    ''' StartValue sits at 11, the shortest list of the five.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>
    Public Enum ItemsChoiceType95
        <Global.System.Xml.Serialization.XmlEnumAttribute("##any:")>
        Item = 0
        BucketCount = 1
        DataElementName = 2
        DataElementOutput = 3
        DataValue = 4
        DistributionType = 5
        EndValue = 6
        LegendName = 7
        LegendText = 8
        MapBuckets = 9
        MapMarkers = 10
        StartValue = 11
    End Enum

    ''' <summary>
    ''' Smallest choice set here, a Name and Value pair. An item whose choice stays at 0 is still
    ''' treated as the wildcard Item, not as Name or Value.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>
    Public Enum ItemsChoiceType96
        <Global.System.Xml.Serialization.XmlEnumAttribute("##any:")>
        Item = 0
        Name = 1
        Value = 2
    End Enum

    ''' <summary>
    ''' Polygon counterpart of ItemsChoiceType99. Both share MapFields, MapMarkerTemplate and
    ''' VectorData, but this one adds MapPolygonTemplate, UseCustomCenterPointTemplate and
    ''' UseCustomPolygonTemplate. As a result VectorData is 6 here and 4 there.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum ItemsChoiceType97
        <Global.System.Xml.Serialization.XmlEnumAttribute("##any:")>
        Item = 0
        MapFields = 1
        MapMarkerTemplate = 2
        MapPolygonTemplate = 3
        UseCustomCenterPointTemplate = 4
        UseCustomPolygonTemplate = 5
        VectorData = 6
    End Enum

    ''' <summary>
    ''' Widest map choice set. The spatial source choices MapShapefile, MapSpatialDataRegion and
    ''' MapSpatialDataSet sit beside binding, rule, template, zoom and visibility choices, numbered
    ''' alphabetically from 1 to 17.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False)>
    Public Enum ItemsChoiceType98
        <Global.System.Xml.Serialization.XmlEnumAttribute("##any:")>
        Item = 0
        DataElementName = 1
        DataElementOutput = 2
        MapBindingFieldPairs = 3
        MapCenterPointRules = 4
        MapDataRegionName = 5
        MapFieldDefinitions = 6
        MapMarkerTemplate = 7
        MapPolygonRules = 8
        MapPolygonTemplate = 9
        MapPolygons = 10
        MapShapefile = 11
        MapSpatialDataRegion = 12
        MapSpatialDataSet = 13
        MaximumZoom = 14
        MinimumZoom = 15
        Transparency = 16
        VisibilityMode = 17
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", IncludeInSchema:=False),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum ItemsChoiceType99
        <Global.System.Xml.Serialization.XmlEnumAttribute("##any:")>
        Item = 0
        MapFields = 1
        MapMarkerTemplate = 2
        UseCustomPointTemplate = 3
        VectorData = 4
    End Enum

    ''' <summary>
    ''' AnonymousType:=True marks an enum built from a value list declared inline in the schema,
    ''' named after its owning type and element. The four-member form (Output, NoOutput,
    ''' ContentsOnly, Auto) is used by the Line, Rectangle, ReportSection, Subreport, TablixCell,
    ''' TablixMember, Tablix and Textbox variants. Each is a distinct type, so values move between
    ''' them only by cast.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum LineTypeDataElementOutput
        ''' <summary>
        ''' Output is 0, so in a newly created object of the owning type this value reads as Output
        ''' until something assigns it.
        ''' </summary>
        Output = 0
        NoOutput = 1
        ContentsOnly = 2
        Auto = 3
    End Enum

    ''' <summary>
    ''' Two-member form, used by the map rule, layer and template variants and by
    ''' StateIndicatorTypeStateDataElementOutput. Its 0 and 1 match the four-member enums. Casting
    ''' ContentsOnly (2) or Auto (3) into it gives a value with no member name, which XmlSerializer
    ''' cannot write.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum MapColorPaletteRuleTypeDataElementOutput
        Output = 0
        NoOutput = 1
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum MapColorRangeRuleTypeDataElementOutput
        Output = 0
        NoOutput = 1
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum MapCustomColorRuleTypeDataElementOutput
        Output = 0
        NoOutput = 1
    End Enum

    ''' <summary>
    ''' Adds [Decimal] = 5 to the five data types of ReportParameterTypeDataType and
    ''' StringWithDataTypeAttributeDataType. Values 0 to 4 line up, so a cast from those enums into
    ''' this one keeps its meaning. Casting [Decimal] back gives 5, which those enums do not define.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum MapFieldDefinitionTypeDataType
        ''' <summary>
        ''' The square brackets only escape VB keywords. The XML text written is the bare name, for
        ''' example Boolean or Integer.
        ''' </summary>
        [Boolean] = 0
        DateTime = 1
        [Integer] = 2
        Float = 3
        [String] = 4
        [Decimal] = 5
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum MapLineLayerTypeDataElementOutput
        Output = 0
        NoOutput = 1
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum MapLineTemplateTypeDataElementOutput
        Output = 0
        NoOutput = 1
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum MapMarkerRuleTypeDataElementOutput
        Output = 0
        NoOutput = 1
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum MapMarkerTemplateTypeDataElementOutput
        Output = 0
        NoOutput = 1
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum MapPointLayerTypeDataElementOutput
        Output = 0
        NoOutput = 1
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum MapPolygonLayerTypeDataElementOutput
        Output = 0
        NoOutput = 1
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum MapPolygonTemplateTypeDataElementOutput
        Output = 0
        NoOutput = 1
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum MapSizeRuleTypeDataElementOutput
        Output = 0
        NoOutput = 1
    End Enum

    ''' <summary>
    ''' None is 0 and so is the default. [End] is escaped because End is a VB keyword, and it is
    ''' still written as End.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum PageBreakTypeBreakLocation
        None = 0
        Start = 1
        [End] = 2
        StartAndEnd = 3
        Between = 4
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum ParagraphTypeListStyle
        None = 0
        Bulleted = 1
        Numbered = 2
    End Enum

    ''' <summary>
    ''' The names match System.Data.CommandType but the numbers do not. There, Text is 1,
    ''' StoredProcedure 4 and TableDirect 512; here they are 0, 1 and 2. Convert between the two by
    ''' name, for example with [Enum].Parse, never by integer cast.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum QueryTypeCommandType
        Text = 0
        StoredProcedure = 1
        TableDirect = 2
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum RectangleTypeDataElementOutput
        Output = 0
        NoOutput = 1
        ContentsOnly = 2
        Auto = 3
    End Enum

    ''' <summary>
    ''' Here Attribute is 0 and Element is 1. TextboxTypeDataElementStyle puts Auto at 0 and shifts
    ''' these to 1 and 2. Casting Element (1) from this enum into that one lands on Attribute, so
    ''' convert by name.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum ReportDataElementStyle
        Attribute = 0
        Element = 1
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum ReportParameterTypeDataType
        [Boolean] = 0
        DateTime = 1
        [Integer] = 2
        Float = 3
        [String] = 4
    End Enum

    ''' <summary>
    ''' Three states, not a Boolean: Auto (2) has no Boolean form. XmlSerializer writes the member
    ''' names, so the text appears as False, True or Auto exactly as spelled here.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum ReportParameterTypeUsedInQuery
        [False] = 0
        [True] = 1
        Auto = 2
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum ReportSectionTypeDataElementOutput
        Output = 0
        NoOutput = 1
        ContentsOnly = 2
        Auto = 3
    End Enum

    ''' <summary>
    ''' Ascending is 0, so a sort direction that is never assigned reads as Ascending.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum SortExpressionTypeDirection
        Ascending = 0
        Descending = 1
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum StateIndicatorTypeStateDataElementOutput
        Output = 0
        NoOutput = 1
    End Enum

    ''' <summary>
    ''' Same five members and numbers as ReportParameterTypeDataType, so a cast between these two
    ''' keeps its meaning.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum StringWithDataTypeAttributeDataType
        [Boolean] = 0
        DateTime = 1
        [Integer] = 2
        Float = 3
        [String] = 4
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum SubreportTypeDataElementOutput
        Output = 0
        NoOutput = 1
        ContentsOnly = 2
        Auto = 3
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum TablixCellTypeDataElementOutput
        Output = 0
        NoOutput = 1
        ContentsOnly = 2
        Auto = 3
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum TablixMemberTypeDataElementOutput
        Output = 0
        NoOutput = 1
        ContentsOnly = 2
        Auto = 3
    End Enum

    ''' <summary>
    ''' None (0) is the default; Before and After are the only other states.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum TablixMemberTypeKeepWithGroup
        None = 0
        Before = 1
        After = 2
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum TablixTypeDataElementOutput
        Output = 0
        NoOutput = 1
        ContentsOnly = 2
        Auto = 3
    End Enum

    ''' <summary>
    ''' LTR is 0 and is therefore the layout direction of any value not set explicitly.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum TablixTypeLayoutDirection
        LTR = 0
        RTL = 1
    End Enum

    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True)>
    Public Enum TextboxTypeDataElementOutput
        Output = 0
        NoOutput = 1
        ContentsOnly = 2
        Auto = 3
    End Enum

    ''' <summary>
    ''' Auto comes first here, so the default differs from ReportDataElementStyle. An unset value
    ''' reads as Auto in this enum but as Attribute in that one.
    ''' </summary>
    <Global.System.SerializableAttribute(),
     Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition", AnonymousType:=True),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")>
    Public Enum TextboxTypeDataElementStyle
        Auto = 0
        Attribute = 1
        Element = 2
    End Enum

End Namespace
