' Holds enums for report-definition XML in the 2010 RDL namespace, each marked for XmlSerializer
' as the type of an anonymous simple type. XmlSerializer reads and writes each member by its name,
' so the names are the exact element text, and renaming one stops existing documents from loading.
' Element types that share a value set still get enums of their own, so equal names in two enums
' are distinct values that convert only by a cast on their ordinals.
Namespace RDL2010

    '''<remarks/>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
    Public Enum BackgroundImageTypeSource
        ''' <summary>
        ''' No member sets an explicit value, so External is 0 and an unset field of this type reads
        ''' as External.
        ''' </summary>
        External
        Embedded
        Database
    End Enum

    '''<remarks/>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
    Public Enum ChartDataPointTypeDataElementOutput
        ''' <summary>
        ''' Unlike the chart member, chart and custom report item variants, this enum has no Auto,
        ''' so an Auto value in a document would fail to deserialize into it.
        ''' </summary>
        Output
        NoOutput
        ContentsOnly
    End Enum

    '''<remarks/>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
    Public Enum ChartDerivedSeriesTypeDerivedSeriesFormula
        ''' <summary>
        ''' Matching is case-sensitive, so MACD and TRIX must stay in capitals to match the document
        ''' text.
        ''' </summary>
        BollingerBands
        MovingAverage
        ExponentialMovingAverage
        TriangularMovingAverage
        WeightedMovingAverage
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

    '''<remarks/>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
    Public Enum ChartLegendColumnTypeColumnType
        Text
        SeriesSymbol
    End Enum

    '''<remarks/>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
    Public Enum ChartLegendCustomItemCellTypeCellType
        ''' <summary>
        ''' Text and SeriesSymbol sit at 0 and 1 here, as in the legend column enum, so casting
        ''' SeriesSymbol from one enum to the other keeps it; Image, at 2, has no counterpart there.
        ''' </summary>
        Text
        SeriesSymbol
        Image
    End Enum

    '''<remarks/>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
    Public Enum ChartMemberTypeDataElementOutput
        Output
        NoOutput
        ContentsOnly
        Auto
    End Enum

    '''<remarks/>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
    Public Enum ChartTypeDataElementOutput
        Output
        NoOutput
        ContentsOnly
        Auto
    End Enum

    '''<remarks/>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
    Public Enum CustomReportItemTypeDataElementOutput
        Output
        NoOutput
        ContentsOnly
        Auto
    End Enum

    '''<remarks/>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
    Public Enum DataSetTypeAccentSensitivity
        ''' <summary>
        ''' Brackets let the keywords True and False serve as member names; since [True] comes
        ''' first, an unset value reads as [True], not [False].
        ''' </summary>
        [True]
        [False]
        Auto
    End Enum

    '''<remarks/>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
    Public Enum DataSetTypeCaseSensitivity
        ''' <summary>
        ''' Same three members in the same order as the accent setting, so the default is again
        ''' [True].
        ''' </summary>
        [True]
        [False]
        Auto
    End Enum

End Namespace
