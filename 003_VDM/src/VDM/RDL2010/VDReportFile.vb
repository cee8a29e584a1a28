' Maps report definition XML, in the report definition namespace, onto plain classes for map
' polygons, tiles, layers, data regions, groups, filters and variables, so XmlSerializer can read
' a document into these objects and write them back. Each class holds private fields behind
' pass-through properties, and the attributes on those properties decide which element or
' attribute each value becomes. Classes nest by reference: a layer list holds polygon or tile
' layers, a data region holds map members, members hold groups, and groups hold filters, page
' breaks and variables. Where a class keeps mixed children in an Items array, the array keeps
' document order, and some classes pair it index for index with an ItemsElementName array naming
' each entry. Unknown attributes, and unknown elements wherever XmlAnyElement is present, are kept
' as raw XML so a read followed by a write loses less.
Imports VDM.RDL2010
Imports System.Xml
Imports System.Xml.Serialization
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace VDM.RDL2010

#Region "Enumerations"

#End Region

#Region "Classes"

    ''' <summary>
    ''' Holds the optional settings of a polygon template as one ordered Items list instead of one
    ''' property per element. Most of its children are plain strings, so the serializer cannot tell
    ''' them apart by type and relies on the parallel ItemsElementName array.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
    SerializableAttribute(), _
    DebuggerStepThroughAttribute(), _
    DesignerCategoryAttribute("code"), _
    XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class MapPolygonTemplateType

        ''' <summary>
        ''' Child values in the order they were read or will be written; each entry is a String, one
        ''' of the declared classes, or an XmlElement for a child the attributes do not list.
        ''' </summary>
        Private itemsField() As Object

        ''' <summary>
        ''' Backing store for the element name of each Items entry; entry i names Items entry i, so
        ''' both arrays must be replaced together.
        ''' </summary>
        Private itemsElementNameField() As ItemsChoiceType87

        ''' <summary>
        ''' Attributes on the template element that no property maps by name.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' Many names here share the String type, so the serializer takes the name of Items(i) from
        ''' ItemsElementName(i). If Items(0) is the string "true" and ItemsElementName(0) names
        ''' ShowLabel, it is written as a ShowLabel element. If the same index names Hidden instead,
        ''' the same string becomes a Hidden element. Children not listed here are read into Items
        ''' as XmlElement objects.
        ''' </summary>
        <XmlElementAttribute("DataElementName", GetType(String)), _
        XmlElementAttribute("Hidden", GetType(String)), _
        XmlElementAttribute("ActionInfo", GetType(ActionInfoType)), _
        XmlElementAttribute("Style", GetType(StyleType)), _
        XmlAnyElementAttribute(), _
        XmlChoiceIdentifierAttribute("ItemsElementName"), _
        XmlElementAttribute("ToolTip", GetType(String)), _
        XmlElementAttribute("Label", GetType(String)), _
        XmlElementAttribute("CenterPointOffsetX", GetType(String)), _
        XmlElementAttribute("LabelPlacement", GetType(String)), _
        XmlElementAttribute("DataElementLabel", GetType(String)), _
        XmlElementAttribute("CenterPointOffsetY", GetType(String)), _
        XmlElementAttribute("DataElementOutput", GetType(MapPolygonTemplateTypeDataElementOutput)), _
        XmlElementAttribute("ScaleFactor", GetType(String)), _
        XmlElementAttribute("ShowLabel", GetType(String)), _
        XmlElementAttribute("OffsetY", GetType(String)), _
        XmlElementAttribute("OffsetX", GetType(String))>
        Public Property Items() As Object()
            Get
                ' Returns the stored array itself, so changing an entry of the result changes this
                ' object.
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps this array from being written as its own element. The serializer reads
        ''' it only through the choice identifier on Items, so its length and order must track
        ''' Items.
        ''' </summary>
        <XmlElementAttribute("ItemsElementName"), XmlIgnoreAttribute()> _
        Public Property ItemsElementName() As ItemsChoiceType87()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(value As ItemsChoiceType87())
                Me.itemsElementNameField = value
            End Set
        End Property

        ''' <summary>
        ''' Catches every attribute of the element that no other member claims, so those attributes
        ''' are written back on output.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Wraps a list of polygons. Because the array property carries XmlElement, each entry is
    ''' written as a sibling MapPolygon element directly under this element with no extra wrapper,
    ''' and a Nothing or empty array writes none.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"),
    SerializableAttribute(), _
    DebuggerStepThroughAttribute(), _
    DesignerCategoryAttribute("code"), _
    XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class MapPolygonsType

        ''' <summary>
        ''' One entry per MapPolygon child, in document order.
        ''' </summary>
        Private mapPolygonField() As MapPolygonType

        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' The element name is fixed here, so no choice array is needed; every entry is written
        ''' under the MapPolygon name.
        ''' </summary>
        <XmlElementAttribute("MapPolygon")> _
        Public Property MapPolygon() As MapPolygonType()
            Get
                Return Me.mapPolygonField
            End Get
            Set(value As MapPolygonType())
                Me.mapPolygonField = value
            End Set
        End Property

        ''' <summary>
        ''' Keeps attributes of the polygons element that no property maps.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds the coloring rules of a polygon layer. The three rule kinds are distinct classes, so
    ''' the runtime type of each Items entry alone picks its element name and no ItemsElementName
    ''' array exists.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class MapPolygonRulesType

        ''' <summary>
        ''' Rule objects in document order, plus XmlElement objects for any child that is not one of
        ''' the three rule kinds.
        ''' </summary>
        Private itemsField() As Object

        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' A MapColorRangeRuleType instance is written as MapColorRangeRule, a
        ''' MapCustomColorRuleType as MapCustomColorRule, and so on; any other object type has no
        ''' mapped name here.
        ''' </summary>
        <XmlElementAttribute("MapColorRangeRule", GetType(MapColorRangeRuleType)), _
         XmlElementAttribute("MapCustomColorRule", GetType(MapCustomColorRuleType)), _
         XmlAnyElementAttribute(), _
         XmlElementAttribute("MapColorPaletteRule", GetType(MapColorPaletteRuleType))> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Keeps attributes of the rules element that no property maps.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Describes one polygon layer: its spatial source, templates, rules, zoom range and data
    ''' binding, all held in one ordered Items list. Several of these names are strings, such as
    ''' Transparency, MinimumZoom and MaximumZoom, so ItemsElementName must say which is which.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class MapPolygonLayerType

        ''' <summary>
        ''' Mixed child values of the layer in document order; the string entries carry element text
        ''' as read, unconverted.
        ''' </summary>
        Private itemsField() As Object

        ''' <summary>
        ''' Element name for each Items entry, aligned by index.
        ''' </summary>
        Private itemsElementNameField() As ItemsChoiceType98

        ''' <summary>
        ''' Layer name, kept apart from Items because it is an XML attribute.
        ''' </summary>
        Private nameField As String

        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' Example: Items holding "20" and "80" with ItemsElementName naming MinimumZoom then
        ''' MaximumZoom writes those two elements in that order. If the two names are swapped, the
        ''' two values are written under each other's names.
        ''' </summary>
        <XmlElementAttribute("MapBindingFieldPairs", GetType(MapBindingFieldPairsType)), _
         XmlElementAttribute("MapSpatialDataSet", GetType(MapSpatialDataSetType)), _
         XmlElementAttribute("Transparency", GetType(String)), _
         XmlElementAttribute("MapPolygonRules", GetType(MapPolygonRulesType)), _
         XmlElementAttribute("MaximumZoom", GetType(String)), _
         XmlElementAttribute("MinimumZoom", GetType(String)), _
         XmlElementAttribute("MapSpatialDataRegion", GetType(MapSpatialDataRegionType)), _
         XmlElementAttribute("MapMarkerTemplate", GetType(MapMarkerTemplateType)), _
         XmlElementAttribute("MapShapefile", GetType(MapShapefileType)), _
         XmlElementAttribute("MapPolygonTemplate", GetType(MapPolygonTemplateType)), _
         XmlElementAttribute("MapPolygons", GetType(MapPolygonsType)), _
         XmlElementAttribute("DataElementName", GetType(String)), _
         XmlElementAttribute("MapCenterPointRules", GetType(MapPointRulesType)), _
         XmlAnyElementAttribute(), _
         XmlElementAttribute("MapFieldDefinitions", GetType(MapFieldDefinitionsType)), _
         XmlElementAttribute("MapDataRegionName", GetType(String)), _
         XmlElementAttribute("DataElementOutput", GetType(MapPolygonLayerTypeDataElementOutput)), _
         XmlChoiceIdentifierAttribute("ItemsElementName"), _
         XmlElementAttribute("VisibilityMode", GetType(String))> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Ignored as an element of its own; consulted only while Items is read or written.
        ''' </summary>
        <XmlElementAttribute("ItemsElementName"), XmlIgnoreAttribute()> _
        Public Property ItemsElementName() As ItemsChoiceType98()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(value As ItemsChoiceType98())
                Me.itemsElementNameField = value
            End Set
        End Property

        ''' <summary>
        ''' Written as a Name attribute on the layer element, typed in the schema as
        ''' normalizedString.
        ''' </summary>
        <XmlAttributeAttribute(DataType:="normalizedString")> _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(value As String)
                Me.nameField = value
            End Set
        End Property

        ''' <summary>
        ''' Keeps attributes of the layer element other than Name.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Describes one map tile. Name, MIMEType and TileData are all strings, so without the parallel
    ''' ItemsElementName array the serializer could not tell a tile's name from its data.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class MapTileType

        ''' <summary>
        ''' Tile strings in document order; TileData is held as the raw element text, not decoded.
        ''' </summary>
        Private itemsField() As Object

        ''' <summary>
        ''' Names each Items entry as Name, MIMEType or TileData, aligned by index.
        ''' </summary>
        Private itemsElementNameField() As ItemsChoiceType83

        ''' <summary>
        ''' Keeps attributes of the tile element that no property maps.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' Choice identifier needed here because every listed child maps to String.
        ''' </summary>
        <XmlElementAttribute("Name", GetType(String)), _
         XmlAnyElementAttribute(), _
         XmlElementAttribute("MIMEType", GetType(String)), _
         XmlElementAttribute("TileData", GetType(String)), _
         XmlChoiceIdentifierAttribute("ItemsElementName")> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Must be kept the same length as Items whenever tiles are built in code.
        ''' </summary>
        <XmlElementAttribute("ItemsElementName"), XmlIgnoreAttribute()> _
        Public Property ItemsElementName() As ItemsChoiceType83()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(value As ItemsChoiceType83())
                Me.itemsElementNameField = value
            End Set
        End Property

        ''' <summary>
        ''' Unmapped attributes of the tile element.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Wraps the tiles of a tile layer as sibling MapTile elements, with no extra wrapper per
    ''' entry.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class MapTilesType

        ''' <summary>
        ''' Tiles in document order; Nothing and an empty array both write no MapTile children.
        ''' </summary>
        Private mapTileField() As MapTileType

        Private anyAttrField() As System.Xml.XmlAttribute

        <XmlElementAttribute("MapTile")> _
        Public Property MapTile() As MapTileType()
            Get
                Return Me.mapTileField
            End Get
            Set(value As MapTileType())
                Me.mapTileField = value
            End Set
        End Property

        ''' <summary>
        ''' Unmapped attributes of the tiles element.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Describes a tile layer: zoom range, transparency, tile style, connection setting, embedded
    ''' tiles and visibility, in one ordered Items list. All entries but MapTiles are strings, so
    ''' names come from ItemsElementName.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class MapTileLayerType

        ''' <summary>
        ''' Layer settings in document order; MapTiles appears as a MapTilesType entry among the
        ''' strings.
        ''' </summary>
        Private itemsField() As Object

        ''' <summary>
        ''' Element name for each Items entry, index for index.
        ''' </summary>
        Private itemsElementNameField() As ItemsChoiceType84

        ''' <summary>
        ''' Layer name, written as an attribute rather than a child element.
        ''' </summary>
        Private nameField As String

        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' Example: Items holding "true" with ItemsElementName naming UseSecureConnection writes a
        ''' UseSecureConnection element containing true; the string is not checked as a boolean
        ''' here.
        ''' </summary>
        <XmlElementAttribute("MaximumZoom", GetType(String)), _
         XmlElementAttribute("Transparency", GetType(String)), _
         XmlElementAttribute("TileStyle", GetType(String)), _
         XmlElementAttribute("MinimumZoom", GetType(String)), _
         XmlElementAttribute("UseSecureConnection", GetType(String)), _
         XmlElementAttribute("MapTiles", GetType(MapTilesType)), _
         XmlAnyElementAttribute(), _
         XmlElementAttribute("VisibilityMode", GetType(String)), _
         XmlChoiceIdentifierAttribute("ItemsElementName")> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        <XmlElementAttribute("ItemsElementName"), XmlIgnoreAttribute()> _
        Public Property ItemsElementName() As ItemsChoiceType84()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(value As ItemsChoiceType84())
                Me.itemsElementNameField = value
            End Set
        End Property

        ''' <summary>
        ''' Written as the Name attribute of the tile layer element.
        ''' </summary>
        <XmlAttributeAttribute(DataType:="normalizedString")> _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(value As String)
                Me.nameField = value
            End Set
        End Property

        ''' <summary>
        ''' Keeps attributes of the tile layer other than Name.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Holds a map's layers in drawing-list order. Each layer kind is its own class, so the runtime
    ''' type of an entry picks its element name. No XmlAnyElement is declared here, so an
    ''' unrecognized child element is not kept in Items.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class MapLayersType

        ''' <summary>
        ''' Layer objects of any of the four kinds, in document order.
        ''' </summary>
        Private itemsField() As Object

        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' A MapPolygonLayerType entry is written as MapPolygonLayer, a MapTileLayerType as
        ''' MapTileLayer, and likewise for line and point layers.
        ''' </summary>
        <XmlElementAttribute("MapLineLayer", GetType(MapLineLayerType)), _
         XmlElementAttribute("MapPolygonLayer", GetType(MapPolygonLayerType)), _
         XmlElementAttribute("MapPointLayer", GetType(MapPointLayerType)), _
         XmlElementAttribute("MapTileLayer", GetType(MapTileLayerType))> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Unmapped attributes of the layers element.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' One level of a map's grouping hierarchy. A member may hold a Group and another MapMember, so
    ''' a tree is built by nesting: a member whose Items hold a Group and a child member, whose own
    ''' Items hold a second Group, describes two grouping levels.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class MapMemberType

        ''' <summary>
        ''' Group and nested member objects in document order, plus XmlElement objects for unlisted
        ''' children.
        ''' </summary>
        Private itemsField() As Object

        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' The types differ, so each entry's type picks its name; a MapMemberType entry is the next
        ''' level down.
        ''' </summary>
        <XmlElementAttribute("MapMember", GetType(MapMemberType)), _
         XmlAnyElementAttribute(), _
         XmlElementAttribute("Group", GetType(GroupType))> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Unmapped attributes of the member element.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Describes a grouping: its expressions, filters, page break, variables, labels and naming,
    ''' all in one ordered Items list. GroupExpressions and ReGroupExpressions share
    ''' GroupExpressionsType, and several children are strings, so ItemsElementName is what
    ''' separates them.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class GroupType

        ''' <summary>
        ''' Group settings in document order, plus XmlElement objects for unlisted children.
        ''' </summary>
        Private itemsField() As Object

        ''' <summary>
        ''' Names each Items entry, aligned by index.
        ''' </summary>
        Private itemsElementNameField() As ItemsChoiceType22

        ''' <summary>
        ''' Group name, held apart from Items because it is an attribute.
        ''' </summary>
        Private nameField As String

        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' Example: one GroupExpressionsType object placed in Items is written as GroupExpressions
        ''' or ReGroupExpressions purely by the matching ItemsElementName entry, since its type fits
        ''' both.
        ''' </summary>
        <XmlElementAttribute("DocumentMapLabel", GetType(StringLocIDType)), _
         XmlElementAttribute("DomainScope", GetType(String)), _
         XmlElementAttribute("Filters", GetType(FiltersType)), _
         XmlAnyElementAttribute(), _
         XmlElementAttribute("DataElementName", GetType(String)), _
         XmlElementAttribute("DataElementOutput", GetType(GroupTypeDataElementOutput)), _
         XmlElementAttribute("GroupExpressions", GetType(GroupExpressionsType)), _
         XmlElementAttribute("ReGroupExpressions", GetType(GroupExpressionsType)), _
         XmlElementAttribute("PageBreak", GetType(PageBreakType)), _
         XmlChoiceIdentifierAttribute("ItemsElementName"), _
         XmlElementAttribute("Variables", GetType(VariablesType)), _
         XmlElementAttribute("Parent", GetType(String)), _
         XmlElementAttribute("PageName", GetType(String))> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Ignored as its own element; read only through the choice identifier on Items.
        ''' </summary>
        <XmlElementAttribute("ItemsElementName"), XmlIgnoreAttribute()> _
        Public Property ItemsElementName() As ItemsChoiceType22()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(value As ItemsChoiceType22())
                Me.itemsElementNameField = value
            End Set
        End Property

        ''' <summary>
        ''' Written as the Name attribute of the Group element.
        ''' </summary>
        <XmlAttributeAttribute(DataType:="normalizedString")> _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(value As String)
                Me.nameField = value
            End Set
        End Property

        ''' <summary>
        ''' Keeps attributes of the group other than Name.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' A string element with its text in Value. No named attributes are declared, so every
    ''' attribute on the element lands in AnyAttr.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class StringLocIDType

        ''' <summary>
        ''' Attributes of the element, all unmapped by name.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' Text content of the element.
        ''' </summary>
        Private valueField As String

        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlText makes Value the element's inner text, not a child element or attribute.
        ''' </summary>
        <XmlTextAttribute()> _
        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set(value As String)
                Me.valueField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Wraps a list of filters as sibling Filter elements, with no extra wrapper per entry.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class FiltersType

        ''' <summary>
        ''' Filters in document order; Nothing and an empty array both write no Filter children.
        ''' </summary>
        Private filterField() As FilterType

        Private anyAttrField() As System.Xml.XmlAttribute

        <XmlElementAttribute("Filter")> _
        Public Property Filter() As FilterType()
            Get
                Return Me.filterField
            End Get
            Set(value As FilterType())
                Me.filterField = value
            End Set
        End Property

        ''' <summary>
        ''' Unmapped attributes of the filters element.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' One filter: an expression, an operator and the values to compare. The three have distinct
    ''' types, so no choice array is needed.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class FilterType

        ''' <summary>
        ''' Filter parts in document order, plus XmlElement objects for unlisted children.
        ''' </summary>
        Private itemsField() As Object

        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' Operator text is read into the FilterTypeOperator enum, so text that matches no member
        ''' of that enum makes the read fail.
        ''' </summary>
        <XmlElementAttribute("FilterExpression", GetType(String)), _
         XmlElementAttribute("Operator", GetType(FilterTypeOperator)), _
         XmlAnyElementAttribute(), _
         XmlElementAttribute("FilterValues", GetType(FilterValuesType))> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Unmapped attributes of the filter element.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Wraps a filter's values as sibling FilterValue elements.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class FilterValuesType

        ''' <summary>
        ''' Values in document order, each with its own optional DataType attribute.
        ''' </summary>
        Private filterValueField() As StringWithDataTypeAttribute

        Private anyAttrField() As System.Xml.XmlAttribute

        <XmlElementAttribute("FilterValue")> _
        Public Property FilterValue() As StringWithDataTypeAttribute()
            Get
                Return Me.filterValueField
            End Get
            Set(value As StringWithDataTypeAttribute())
                Me.filterValueField = value
            End Set
        End Property

        ''' <summary>
        ''' Unmapped attributes of the filter values element.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' A string element whose text is in Value and whose optional DataType attribute says how to
    ''' treat it. XmlInclude lets the serializer accept LocIDStringWithDataTypeAttribute wherever
    ''' this base type is declared, writing an xsi:type marker for such entries so they read back as
    ''' the subclass.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition"), _
     XmlIncludeAttribute(GetType(LocIDStringWithDataTypeAttribute))> _
    Public Class StringWithDataTypeAttribute

        ''' <summary>
        ''' DataType is an enum, a value type that cannot be Nothing, so absence is tracked
        ''' separately by the flag below.
        ''' </summary>
        Private dataTypeField As StringWithDataTypeAttributeDataType

        ''' <summary>
        ''' True only when DataType should be written or was present on read.
        ''' </summary>
        Private dataTypeFieldSpecified As Boolean

        Private anyAttrField() As System.Xml.XmlAttribute

        Private valueField As String

        ''' <summary>
        ''' Written as the DataType attribute only while DataTypeSpecified is True.
        ''' </summary>
        <XmlAttributeAttribute()> _
        Public Property DataType() As StringWithDataTypeAttributeDataType
            Get
                Return Me.dataTypeField
            End Get
            Set(value As StringWithDataTypeAttributeDataType)
                Me.dataTypeField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlSerializer pairs a member named DataTypeSpecified with DataType. When False, DataType
        ''' is not written. On read it is set True only if the attribute was present, so a value
        ''' read without one keeps the enum's default value here.
        ''' </summary>
        <XmlIgnoreAttribute()> _
        Public Property DataTypeSpecified() As Boolean
            Get
                Return Me.dataTypeFieldSpecified
            End Get
            Set(value As Boolean)
                Me.dataTypeFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' Attributes other than DataType.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property

        ''' <summary>
        ''' Text content of the element, written as inner text.
        ''' </summary>
        <XmlTextAttribute()> _
        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set(value As String)
                Me.valueField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Extends the typed string with an EvaluationMode attribute, and is chosen over the base
    ''' through the XmlInclude on the base class.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class LocIDStringWithDataTypeAttribute
        Inherits StringWithDataTypeAttribute

        ''' <summary>
        ''' Starts at Auto to match the DefaultValue below, so an element read without the attribute
        ''' holds the same value the serializer treats as absent.
        ''' </summary>
        Private evaluationModeField As EvaluationModeType = EvaluationModeType.Auto

        ''' <summary>
        ''' Unmapped attributes seen by this subclass, named AnyAttr1 to differ from the base class
        ''' AnyAttr.
        ''' </summary>
        Private anyAttr1Field() As System.Xml.XmlAttribute

        ''' <summary>
        ''' XmlSerializer skips writing an attribute whose value equals its DefaultValue, so
        ''' EvaluationMode appears in output only when it is not Auto.
        ''' </summary>
        <DefaultValueAttribute(EvaluationModeType.Auto), _
         XmlAttributeAttribute()> _
        Public Property EvaluationMode() As EvaluationModeType
            Get
                Return Me.evaluationModeField
            End Get
            Set(value As EvaluationModeType)
                Me.evaluationModeField = value
            End Set
        End Property

        ''' <summary>
        ''' Catch-all attribute array declared on the subclass beside the inherited AnyAttr.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr1() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttr1Field
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttr1Field = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Wraps a group's expressions as sibling GroupExpression elements of plain text.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class GroupExpressionsType

        ''' <summary>
        ''' Expressions in document order; the order of entries is the order they are written.
        ''' </summary>
        Private groupExpressionField() As String

        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' Each string becomes one GroupExpression element; Nothing or an empty array writes none.
        ''' </summary>
        <XmlElementAttribute("GroupExpression")> _
        Public Property GroupExpression() As String()
            Get
                Return Me.groupExpressionField
            End Get
            Set(value As String())
                Me.groupExpressionField = value
            End Set
        End Property

        ''' <summary>
        ''' Unmapped attributes of the expressions element.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Page break settings for a group. Disabled and ResetPageNumber are both strings, so
    ''' ItemsElementName decides which one each string entry is.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class PageBreakType

        ''' <summary>
        ''' Break settings in document order; BreakLocation arrives as an enum value, the others as
        ''' text.
        ''' </summary>
        Private itemsField() As Object

        ''' <summary>
        ''' Element name for each Items entry, index for index.
        ''' </summary>
        Private itemsElementNameField() As ItemsChoiceType14

        ''' <summary>
        ''' Unmapped attributes of the page break element.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' Example: Items holding "true" with ItemsElementName naming Disabled writes a Disabled
        ''' element; naming ResetPageNumber instead writes the same text under that name.
        ''' </summary>
        <XmlElementAttribute("BreakLocation", GetType(PageBreakTypeBreakLocation)), _
         XmlAnyElementAttribute(), _
         XmlChoiceIdentifierAttribute("ItemsElementName"), _
         XmlElementAttribute("Disabled", GetType(String)), _
         XmlElementAttribute("ResetPageNumber", GetType(String))> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        <XmlElementAttribute("ItemsElementName"), XmlIgnoreAttribute()> _
        Public Property ItemsElementName() As ItemsChoiceType14()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(value As ItemsChoiceType14())
                Me.itemsElementNameField = value
            End Set
        End Property

        ''' <summary>
        ''' Keeps attributes of the page break element.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Wraps a list of variables as sibling Variable elements, keeping unlisted children as
    ''' XmlElement objects in the same list.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class VariablesType

        ''' <summary>
        ''' Variable objects and raw unlisted elements, in document order.
        ''' </summary>
        Private itemsField() As Object

        Private anyAttrField() As System.Xml.XmlAttribute

        <XmlAnyElementAttribute(), _
         XmlElementAttribute("Variable", GetType(VariableType))> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Unmapped attributes of the variables element.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' One named variable with a typed Value and a Writable flag. The two children have distinct
    ''' types, so no choice array is needed.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class VariableType

        ''' <summary>
        ''' Value and Writable entries in document order.
        ''' </summary>
        Private itemsField() As Object

        ''' <summary>
        ''' Variable name, written as an attribute.
        ''' </summary>
        Private nameField As String

        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' Writable is read as Boolean, so its text must be valid XML boolean text such as true,
        ''' false, 1 or 0. Value keeps its own DataType attribute through
        ''' StringWithDataTypeAttribute.
        ''' </summary>
        <XmlElementAttribute("Value", GetType(StringWithDataTypeAttribute)), _
         XmlElementAttribute("Writable", GetType(Boolean)), _
         XmlAnyElementAttribute()> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Written as the Name attribute of the Variable element.
        ''' </summary>
        <XmlAttributeAttribute(DataType:="normalizedString")> _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(value As String)
                Me.nameField = value
            End Set
        End Property

        ''' <summary>
        ''' Keeps attributes of the variable other than Name.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' A named map data region: the dataset it reads, its filters and its member hierarchy. The
    ''' three child kinds have distinct types, so the type of each Items entry names it.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class MapDataRegionType

        ''' <summary>
        ''' Region parts in document order, plus XmlElement objects for unlisted children.
        ''' </summary>
        Private itemsField() As Object

        ''' <summary>
        ''' Region name, held apart from Items because it is an attribute.
        ''' </summary>
        Private nameField As String

        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' DataSetName is the only string child, so a String entry is always written as
        ''' DataSetName.
        ''' </summary>
        <XmlElementAttribute("Filters", GetType(FiltersType)), _
         XmlElementAttribute("MapMember", GetType(MapMemberType)), _
         XmlAnyElementAttribute(), _
         XmlElementAttribute("DataSetName", GetType(String))> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Written as the Name attribute of the region element.
        ''' </summary>
        <XmlAttributeAttribute(DataType:="normalizedString")> _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(value As String)
                Me.nameField = value
            End Set
        End Property

        ''' <summary>
        ''' Keeps attributes of the region other than Name.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Wraps a map's data regions as sibling MapDataRegion elements.
    ''' </summary>
    <GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     SerializableAttribute(), _
     DebuggerStepThroughAttribute(), _
     DesignerCategoryAttribute("code"), _
     XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")> _
    Public Class MapDataRegionsType

        ''' <summary>
        ''' Regions in document order; Nothing and an empty array both write no MapDataRegion
        ''' children.
        ''' </summary>
        Private mapDataRegionField() As MapDataRegionType

        Private anyAttrField() As System.Xml.XmlAttribute

        <XmlElementAttribute("MapDataRegion")> _
        Public Property MapDataRegion() As MapDataRegionType()
            Get
                Return Me.mapDataRegionField
            End Get
            Set(value As MapDataRegionType())
                Me.mapDataRegionField = value
            End Set
        End Property

        ''' <summary>
        ''' Unmapped attributes of the data regions element.
        ''' </summary>
        <XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class


#End Region


End Namespace
