' Classes that XmlSerializer maps to and from report-definition XML: a map, a rectangle, a
' subreport and a tablix, plus the pieces a tablix is built from. A tablix body nests columns,
' then rows, then cells. Its row and column hierarchies nest members that can hold further member
' lists. Most classes keep their children in one Object array in document order. Where several
' element names share a CLR type, a parallel enum array names the element of each item. Unmapped
' child elements and attributes are kept in Items and AnyAttr instead of being dropped.
Option Explicit On
Option Strict On

#Disable Warning IDE0079 ' Remove unnecessary suppression
#Disable Warning IDE1006 ' Naming Styles
#Disable Warning IDE0044 ' Add readonly modifier
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace RDL2010
''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class MapType
    ''' <summary>
    ''' Child elements of the map in document order. Each entry holds a value of the CLR type mapped
    ''' to its element name on Items, or an XmlElement for a child that no attribute maps.
    ''' </summary>
    Private itemsField() As Object
    ''' <summary>
    ''' Runs parallel to itemsField: entry i names the element that itemsField entry i was read from
    ''' or will be written as. The two arrays must keep the same length and order.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType116
    ''' <summary>
    ''' Read and written as an attribute of the map element, not as a child element.
    ''' </summary>
    Private nameField As String
    ''' <summary>
    ''' Attributes on the map element that no property maps. The serializer collects them here on
    ''' read and emits them again on write.
    ''' </summary>
    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' XmlSerializer needs this public parameterless constructor to create the object before it
    ''' fills the properties while reading.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("ActionInfo", GetType(ActionInfoType)),
     XmlElementAttribute("AntiAliasing", GetType(String)),
     XmlElementAttribute("Bookmark", GetType(String)),
     XmlElementAttribute("CustomProperties", GetType(CustomPropertiesType)),
     XmlElementAttribute("DataElementName", GetType(String)),
     XmlElementAttribute("DataElementOutput", GetType(Object)),
     XmlElementAttribute("DocumentMapLabel", GetType(StringLocIDType)),
     XmlElementAttribute("Height", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("Left", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("MapBorderSkin", GetType(MapBorderSkinType)),
     XmlElementAttribute("MapColorScale", GetType(MapColorScaleType)),
     XmlElementAttribute("MapDataRegions", GetType(MapDataRegionsType)),
     XmlElementAttribute("MapDistanceScale", GetType(MapDistanceScaleType)),
     XmlElementAttribute("MapLayers", GetType(MapLayersType)),
     XmlElementAttribute("MapLegends", GetType(MapLegendsType)),
     XmlElementAttribute("MapTitles", GetType(MapTitlesType)),
     XmlElementAttribute("MapViewport", GetType(MapViewportType)),
     XmlElementAttribute("MaximumSpatialElementCount", GetType(UInteger)),
     XmlElementAttribute("MaximumTotalPointCount", GetType(UInteger)),
     XmlElementAttribute("PageBreak", GetType(PageBreakType)),
     XmlElementAttribute("PageName", GetType(String)),
     XmlElementAttribute("RepeatWith", GetType(String)),
     XmlElementAttribute("ShadowIntensity", GetType(String)),
     XmlElementAttribute("Style", GetType(StyleType)),
     XmlElementAttribute("TextAntiAliasingQuality", GetType(String)),
     XmlElementAttribute("TileLanguage", GetType(String)),
     XmlElementAttribute("ToolTip", GetType(StringLocIDType)),
     XmlElementAttribute("Top", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("Visibility", GetType(VisibilityType)),
     XmlElementAttribute("Width", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("ZIndex", GetType(UInteger)),
     XmlChoiceIdentifierAttribute("ItemsElementName")>
    Public Property Items() As Object()
        Get
            ' Returns the stored array itself, not a copy. DataElementOutput is typed Object here,
            ' unlike the dedicated types the other classes use, so code that reads it must check
            ' the runtime type of the entry.
            Return Me.itemsField
        End Get
        Set
            ' Example: for a map 2in wide and 1in high, Items is {"2in", "1in"} and
            ' ItemsElementName holds the entries naming Width and Height. Both values are Strings,
            ' so only the parallel array tells the serializer which element to emit for each.
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlElementAttribute("ItemsElementName"),
     XmlIgnoreAttribute()>
    Public Property ItemsElementName() As ItemsChoiceType116()
        Get
            ' XmlIgnore stops this array being written as an element of its own. The serializer
            ' reaches it only through XmlChoiceIdentifierAttribute on Items.
            Return Me.itemsElementNameField
        End Get
        Set
            ' Reassign this whenever Items gains, loses or reorders entries, because entry i
            ' labels Items entry i.
            Me.itemsElementNameField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAttributeAttribute(DataType:="normalizedString")>
    Public Property Name() As String
        Get
            ' Declared as the XML Schema type normalizedString, which excludes carriage returns,
            ' line feeds and tabs.
            Return Me.nameField
        End Get
        Set
            Me.nameField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class RectangleType
    ''' <summary>
    ''' Same layout as the map class: children in an Object array with a parallel choice array.
    ''' ReportItems entries hold a ReportItemsType for the items placed inside the rectangle.
    ''' </summary>
    Private itemsField() As Object
    ''' <summary>
    ''' Needed because Bookmark, DataElementName, LinkToChild, PageName, RepeatWith and the four
    ''' size and position strings all map to String and share the array.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType15
    Private nameField As String
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("ActionInfo", GetType(ActionInfoType)),
     XmlElementAttribute("Bookmark", GetType(String)),
     XmlElementAttribute("CustomProperties", GetType(CustomPropertiesType)),
     XmlElementAttribute("DataElementName", GetType(String)),
     XmlElementAttribute("DataElementOutput", GetType(RectangleTypeDataElementOutput)),
     XmlElementAttribute("DocumentMapLabel", GetType(StringLocIDType)),
     XmlElementAttribute("Height", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("KeepTogether", GetType(Boolean)),
     XmlElementAttribute("Left", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("LinkToChild", GetType(String)),
     XmlElementAttribute("OmitBorderOnPageBreak", GetType(Boolean)),
     XmlElementAttribute("PageBreak", GetType(PageBreakType)),
     XmlElementAttribute("PageName", GetType(String)),
     XmlElementAttribute("RepeatWith", GetType(String)),
     XmlElementAttribute("ReportItems", GetType(VDM.RDL2010.ReportItemsType)),
     XmlElementAttribute("Style", GetType(StyleType)),
     XmlElementAttribute("ToolTip", GetType(StringLocIDType)),
     XmlElementAttribute("Top", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("Visibility", GetType(VisibilityType)),
     XmlElementAttribute("Width", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("ZIndex", GetType(UInteger)),
     XmlChoiceIdentifierAttribute("ItemsElementName")>
    Public Property Items() As Object()
        Get
            ' KeepTogether and OmitBorderOnPageBreak are read with XML boolean rules: true, false,
            ' 1 and 0 are accepted, and any other text makes deserialization throw.
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlElementAttribute("ItemsElementName"),
     XmlIgnoreAttribute()>
    Public Property ItemsElementName() As ItemsChoiceType15()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            ' Must match Items in length and order after any edit, as with the map class.
            Me.itemsElementNameField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAttributeAttribute(DataType:="normalizedString")>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class SubreportType
    ''' <summary>
    ''' Subreport element. ReportName and Parameters sit in Items like any other child, so there is
    ''' no dedicated property for either.
    ''' </summary>
    Private itemsField() As Object
    ''' <summary>
    ''' Labels each Items entry. Bookmark, DataElementName, NoRowsMessage, RepeatWith, ReportName
    ''' and the size strings are all Strings, and KeepTogether, MergeTransactions and
    ''' OmitBorderOnPageBreak are all Booleans.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType21
    Private nameField As String
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("ActionInfo", GetType(ActionInfoType)),
     XmlElementAttribute("Bookmark", GetType(String)),
     XmlElementAttribute("CustomProperties", GetType(CustomPropertiesType)),
     XmlElementAttribute("DataElementName", GetType(String)),
     XmlElementAttribute("DataElementOutput", GetType(SubreportTypeDataElementOutput)),
     XmlElementAttribute("DocumentMapLabel", GetType(StringLocIDType)),
     XmlElementAttribute("Height", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("KeepTogether", GetType(Boolean)),
     XmlElementAttribute("Left", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("MergeTransactions", GetType(Boolean)),
     XmlElementAttribute("NoRowsMessage", GetType(String)),
     XmlElementAttribute("OmitBorderOnPageBreak", GetType(Boolean)),
     XmlElementAttribute("Parameters", GetType(ParametersType)),
     XmlElementAttribute("RepeatWith", GetType(String)),
     XmlElementAttribute("ReportName", GetType(String)),
     XmlElementAttribute("Style", GetType(StyleType)),
     XmlElementAttribute("ToolTip", GetType(StringLocIDType)),
     XmlElementAttribute("Top", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("Visibility", GetType(VisibilityType)),
     XmlElementAttribute("Width", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("ZIndex", GetType(UInteger)),
     XmlChoiceIdentifierAttribute("ItemsElementName")>
    Public Property Items() As Object()
        Get
            ' To find the report name, scan ItemsElementName for the entry naming ReportName and
            ' read Items at the same index. For example, if entry 3 names ReportName, Items(3)
            ' holds the report name string.
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlElementAttribute("ItemsElementName"),
     XmlIgnoreAttribute()>
    Public Property ItemsElementName() As ItemsChoiceType21()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            ' Replacing Items without updating this array leaves stale labels that pair values
            ' with the wrong element names.
            Me.itemsElementNameField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAttributeAttribute(DataType:="normalizedString")>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            ' Attributes on the subreport element that no property maps, kept so they are written
            ' back.
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixType
    ''' <summary>
    ''' Tablix element. Its body, corner, row and column hierarchies, sort expressions and filters
    ''' all arrive as entries in one Items array, not as separate properties.
    ''' </summary>
    Private itemsField() As Object
    ''' <summary>
    ''' Essential here because TablixColumnHierarchy and TablixRowHierarchy both map to
    ''' TablixHierarchyType. Example: Items {body, h1, h2} with names {TablixBody,
    ''' TablixColumnHierarchy, TablixRowHierarchy} makes h1 the columns. Swapping the last two names
    ''' swaps rows and columns on write.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType82
    Private nameField As String
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("ActionInfo", GetType(ActionInfoType)),
     XmlElementAttribute("Bookmark", GetType(String)),
     XmlElementAttribute("CustomProperties", GetType(CustomPropertiesType)),
     XmlElementAttribute("DataElementName", GetType(String)),
     XmlElementAttribute("DataElementOutput", GetType(TablixTypeDataElementOutput)),
     XmlElementAttribute("DataSetName", GetType(String)),
     XmlElementAttribute("DocumentMapLabel", GetType(StringLocIDType)),
     XmlElementAttribute("Filters", GetType(FiltersType)),
     XmlElementAttribute("FixedColumnHeaders", GetType(Boolean)),
     XmlElementAttribute("FixedRowHeaders", GetType(Boolean)),
     XmlElementAttribute("GroupsBeforeRowHeaders", GetType(UInteger)),
     XmlElementAttribute("Height", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("KeepTogether", GetType(Boolean)),
     XmlElementAttribute("LayoutDirection", GetType(TablixTypeLayoutDirection)),
     XmlElementAttribute("Left", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("NoRowsMessage", GetType(String)),
     XmlElementAttribute("OmitBorderOnPageBreak", GetType(Boolean)),
     XmlElementAttribute("PageBreak", GetType(PageBreakType)),
     XmlElementAttribute("PageName", GetType(String)),
     XmlElementAttribute("RepeatColumnHeaders", GetType(Boolean)),
     XmlElementAttribute("RepeatRowHeaders", GetType(Boolean)),
     XmlElementAttribute("RepeatWith", GetType(String)),
     XmlElementAttribute("SortExpressions", GetType(SortExpressionsType)),
     XmlElementAttribute("Style", GetType(StyleType)),
     XmlElementAttribute("TablixBody", GetType(TablixBodyType)),
     XmlElementAttribute("TablixColumnHierarchy", GetType(TablixHierarchyType)),
     XmlElementAttribute("TablixCorner", GetType(TablixCornerType)),
     XmlElementAttribute("TablixRowHierarchy", GetType(TablixHierarchyType)),
     XmlElementAttribute("ToolTip", GetType(StringLocIDType)),
     XmlElementAttribute("Top", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("Visibility", GetType(VisibilityType)),
     XmlElementAttribute("Width", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("ZIndex", GetType(UInteger)),
     XmlChoiceIdentifierAttribute("ItemsElementName")>
    Public Property Items() As Object()
        Get
            ' GroupsBeforeRowHeaders and ZIndex are UInteger. A negative, fractional or
            ' non-numeric value in the XML makes deserialization throw instead of being clamped.
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlElementAttribute("ItemsElementName"),
     XmlIgnoreAttribute()>
    Public Property ItemsElementName() As ItemsChoiceType82()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            ' Keep this array the same length as Items, in the same order.
            Me.itemsElementNameField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAttributeAttribute(DataType:="normalizedString")>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixBodyType
    ''' <summary>
    ''' No choice array is needed here: TablixColumns and TablixRows map to different types, so the
    ''' runtime type of each entry tells which element it is. XmlElement entries are unmapped
    ''' children.
    ''' </summary>
    Private itemsField() As Object
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("TablixColumns", GetType(TablixColumnsType)),
     XmlElementAttribute("TablixRows", GetType(TablixRowsType))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixColumnsType
    ''' <summary>
    ''' Each TablixColumnType entry stands for one TablixColumn element. The serializer keeps
    ''' document order on read and writes the entries back in array order.
    ''' </summary>
    Private itemsField() As Object
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("TablixColumn", GetType(TablixColumnType))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixColumnType
    ''' <summary>
    ''' Width is the only mapped child. It is kept as text with its unit, for example "1.5in", and
    ''' is not converted to a number.
    ''' </summary>
    Private itemsField() As Object
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("Width", GetType(String), DataType:="normalizedString")>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixRowsType
    ''' <summary>
    ''' One TablixRowType entry for each TablixRow element, in document order.
    ''' </summary>
    Private itemsField() As Object
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("TablixRow", GetType(TablixRowType))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixRowType
    ''' <summary>
    ''' String entries are the row height and TablixCellsType entries are the cells. Unmapped
    ''' children arrive as XmlElement, not String, so a type test is enough to tell them apart.
    ''' </summary>
    Private itemsField() As Object
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("Height", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("TablixCells", GetType(TablixCellsType))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixCellsType
    ''' <summary>
    ''' One TablixCellType entry for each TablixCell element in the row, in document order.
    ''' </summary>
    Private itemsField() As Object
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("TablixCell", GetType(TablixCellType))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixCellType
    ''' <summary>
    ''' CellContents, DataElementName and DataElementOutput map to three distinct types, so the cell
    ''' needs no choice array.
    ''' </summary>
    Private itemsField() As Object
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("CellContents", GetType(CellContentsType)),
     XmlElementAttribute("DataElementName", GetType(String)),
     XmlElementAttribute("DataElementOutput", GetType(TablixCellTypeDataElementOutput))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixHierarchyType
    ''' <summary>
    ''' Holds the TablixMembers list of a row or column hierarchy. Which one it is depends only on
    ''' the choice entry that labels it in the parent tablix.
    ''' </summary>
    Private itemsField() As Object
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("TablixMembers", GetType(TablixMembersType))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixMembersType
    ''' <summary>
    ''' A typed array with no XmlAnyElement, so child elements other than TablixMember are not
    ''' stored by this class.
    ''' </summary>
    Private tablixMemberField() As TablixMemberType
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlElementAttribute("TablixMember")>
    Public Property TablixMember() As TablixMemberType()
        Get
            ' Walking a hierarchy means recursing: each member may carry a TablixMembers entry in
            ' its Items, which leads back to this property.
            Return Me.tablixMemberField
        End Get
        Set
            Me.tablixMemberField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixMemberType
    ''' <summary>
    ''' One member of a row or column hierarchy. Its group, sort, header and nested member list all
    ''' sit in Items, labelled by itemsElementNameField.
    ''' </summary>
    Private itemsField() As Object
    ''' <summary>
    ''' Needed because FixedData, HideIfNoRows, KeepTogether and RepeatOnNewPage are all Booleans.
    ''' Example: Items {True, False} with names {KeepTogether, RepeatOnNewPage} writes KeepTogether
    ''' as true and RepeatOnNewPage as false.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType81
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("CustomProperties", GetType(CustomPropertiesType)),
     XmlElementAttribute("DataElementName", GetType(String)),
     XmlElementAttribute("DataElementOutput", GetType(TablixMemberTypeDataElementOutput)),
     XmlElementAttribute("FixedData", GetType(Boolean)),
     XmlElementAttribute("Group", GetType(GroupType)),
     XmlElementAttribute("HideIfNoRows", GetType(Boolean)),
     XmlElementAttribute("KeepTogether", GetType(Boolean)),
     XmlElementAttribute("KeepWithGroup", GetType(TablixMemberTypeKeepWithGroup)),
     XmlElementAttribute("RepeatOnNewPage", GetType(Boolean)),
     XmlElementAttribute("SortExpressions", GetType(SortExpressionsType)),
     XmlElementAttribute("TablixHeader", GetType(TablixHeaderType)),
     XmlElementAttribute("TablixMembers", GetType(TablixMembersType)),
     XmlElementAttribute("Visibility", GetType(VisibilityType)),
     XmlChoiceIdentifierAttribute("ItemsElementName")>
    Public Property Items() As Object()
        Get
            ' A TablixMembers entry in this array nests further members under this one, which
            ' makes the hierarchy recursive.
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlElementAttribute("ItemsElementName"),
     XmlIgnoreAttribute()>
    Public Property ItemsElementName() As ItemsChoiceType81()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixCornerType
    ''' <summary>
    ''' Corner area of the tablix. It only wraps the corner rows element, plus any unmapped children
    ''' as XmlElement.
    ''' </summary>
    Private itemsField() As Object
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("TablixCornerRows", GetType(TablixCornerRowsType))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixCornerRowsType
    ''' <summary>
    ''' One TablixCornerRowType entry for each TablixCornerRow element, in document order.
    ''' </summary>
    Private itemsField() As Object
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("TablixCornerRow", GetType(TablixCornerRowType))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = Value
        End Set
    End Property
End Class

''' <remarks/>
<SerializableAttribute(),
 GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
 DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixCornerRowType
    ''' <summary>
    ''' Each TablixCornerCellType entry is one corner cell of the row. The entries keep document
    ''' order through read and write.
    ''' </summary>
    Private itemsField() As Object
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
    End Sub

    ''' <remarks/>
    <XmlAnyElementAttribute(),
     XmlElementAttribute("TablixCornerCell", GetType(TablixCornerCellType))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = Value
        End Set
    End Property

    ''' <remarks/>
    <XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            ' Attributes on the corner row element that no property maps, kept so they are written
            ' back.
            Me.anyAttrField = Value
        End Set
    End Property
End Class

End Namespace
#Enable Warning IDE1006 ' Naming Styles
#Enable Warning IDE0044 ' Add readonly modifier
#Enable Warning IDE0079 ' Remove unnecessary suppression
