' Represents a report definition's map viewport, titles, legends, lines, fields, line templates,
' line rules, color rules and buckets as plain classes that XmlSerializer reads from XML and
' writes back. No member does more than read or write a private field. The classes nest: wrappers
' such as MapTitlesType, MapLegendsType, MapLinesType, MapFieldsType and MapBucketsType hold
' arrays of item classes, and those item classes hold nested objects like MapLegendTitleType,
' MapFieldsType or MapBucketsType inside their Items arrays. Most item classes keep child elements
' in an Object array that is paired, index by index, with an enum array naming each element, so
' both arrays must be set together at the same length. Every class also gathers unmapped
' attributes in AnyAttr so they survive a read-and-write round trip, and Option Strict Off allows
' implicit narrowing conversions and late binding throughout the file.
Option Strict Off
Namespace VDM.RDL2010
#Region "Le code a été généré par un outil."
'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapViewportType
    
    ''' <summary>
    ''' Child elements of the viewport in document order. Each one is a String, one of the nested
    ''' map types, or an XmlElement for an element not named in the Items attributes, and index i
    ''' pairs with itemsElementNameField(i).
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' Names the element each Items entry was read from or will be written as. XmlSerializer
    ''' depends on it because many of the names here share the String type.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType113
    
    ''' <summary>
    ''' Attributes on the viewport element that no property maps. They are kept as XmlAttribute
    ''' nodes and written back as-is, so unknown attributes are not lost when a definition is loaded
    ''' and saved.
    ''' </summary>
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("GridUnderContent", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("LeftMargin", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapCoordinateSystem", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("ContentMargin", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("TopMargin", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlAnyElementAttribute(),  _
     Global.System.Xml.Serialization.XmlElementAttribute("BottomMargin", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapCustomView", GetType(MapCustomViewType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MinimumZoom", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("ProjectionCenterX", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapSize", GetType(MapSizeType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MaximumZoom", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("SimplificationResolution", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Style", GetType(StyleType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("ProjectionCenterY", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("RightMargin", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("ZIndex", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapLocation", GetType(MapLocationType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapDataBoundView", GetType(MapDataBoundViewType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapElementView", GetType(MapElementViewType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapParallels", GetType(MapGridLinesType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapProjection", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapMeridians", GetType(MapGridLinesType)),  _
     Global.System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapLimits", GetType(MapLimitsType))>  _
    Public Property Items() As Object()
        Get
            ' Returns the stored array itself, not a copy, so changing an element through the
            ' result changes this object. It is Nothing until an array is assigned.
            Return Me.itemsField
        End Get
        Set
            ' Replacing Items without replacing ItemsElementName leaves the two arrays out of
            ' step. On write, entry i is named by ItemsElementName(i), so MapParallels and
            ' MapMeridians, which are both MapGridLinesType, can be told apart only by that name.
            Me.itemsField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType113()
        Get
            ' XmlSerializer reads this through XmlChoiceIdentifierAttribute("ItemsElementName") on
            ' Items. XmlIgnoreAttribute keeps the array from being written as an element of its
            ' own, so its XmlElementAttribute name has no effect on output.
            Return Me.itemsElementNameField
        End Get
        Set
            ' Assign an array of the same length as Items. For Items = {"0", styleObj}, the
            ' entries must select ZIndex and then Style in that order, and a missing or mismatched
            ' entry makes serialization fail.
            Me.itemsElementNameField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            ' Holds the extra attributes the last read found, or whatever a caller set. Nothing
            ' means no extra attributes are written.
            Return Me.anyAttrField
        End Get
        Set
            ' Assigned attributes are emitted on the viewport element alongside the mapped child
            ' content when the object is serialized.
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapTitleType
    
    ''' <summary>
    ''' Title child elements in document order. Text, Position, Angle and the margin values arrive
    ''' as raw strings with no parsing, while MapLocation, MapSize, Style and ActionInfo become
    ''' their own typed objects.
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' Element names matching itemsField index for index. For a title with Text "Sales" and Hidden
    ''' "true", Items is {"Sales","true"} and this array selects Text, then Hidden.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType108
    
    ''' <summary>
    ''' Backing store for the Name attribute. It stays Nothing when the element has no Name
    ''' attribute, and in that case no attribute is written.
    ''' </summary>
    Private nameField As String
    
    ''' <summary>
    ''' Catch-all for attributes other than Name; XmlAnyAttribute collects them here instead of
    ''' dropping them.
    ''' </summary>
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("MapLocation", GetType(MapLocationType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Style", GetType(StyleType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Position", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("RightMargin", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapSize", GetType(MapSizeType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("ToolTip", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("TextShadowOffset", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Text", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlElementAttribute("ZIndex", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("LeftMargin", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("ActionInfo", GetType(ActionInfoType)),  _
     Global.System.Xml.Serialization.XmlAnyElementAttribute(),  _
     Global.System.Xml.Serialization.XmlElementAttribute("TopMargin", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Angle", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Hidden", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DockOutsideViewport", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("BottomMargin", GetType(System.String))>  _
    Public Property Items() As Object()
        Get
            ' Returns the live array, so callers who edit entries in place must keep
            ' ItemsElementName in step themselves.
            Return Me.itemsField
        End Get
        Set
            ' The serializer checks each object's runtime type against the types listed for its
            ' chosen name. A MapSizeType placed where ItemsElementName says Text therefore cannot
            ' be written.
            Me.itemsField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType108()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            ' Set this after Items or together with it. Neither setter checks the other array, so
            ' a mismatch only shows up when the object is serialized.
            Me.itemsElementNameField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAttributeAttribute(DataType:="normalizedString")>  _
    Public Property Name() As String
        Get
            ' Name is an XML attribute, unlike Text and the other settings, which are held as
            ' child elements in Items.
            Return Me.nameField
        End Get
        Set
            ' The value is declared with the normalizedString data type, but the setter stores it
            ' as given and does no normalization itself.
            Me.nameField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapTitlesType
    
    ''' <summary>
    ''' Each entry is written as a sibling MapTitle element directly under this element, with no
    ''' extra element wrapping the array. A read fills it in document order and keeps duplicates.
    ''' </summary>
    Private mapTitleField() As MapTitleType
    
    ''' <summary>
    ''' Unmapped attributes on the collection element itself, separate from the ones kept on each
    ''' MapTitleType.
    ''' </summary>
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("MapTitle")>  _
    Public Property MapTitle() As MapTitleType()
        Get
            ' Returns the array the field holds. Because arrays have a fixed length, adding a
            ' title means assigning a larger array.
            Return Me.mapTitleField
        End Get
        Set
            ' On write, both Nothing and an empty array produce no MapTitle elements.
            Me.mapTitleField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapLegendTitleType
    
    ''' <summary>
    ''' Caption, TitleSeparator and TitleSeparatorColor are kept as strings, and Style as a
    ''' StyleType object. Only Style can be recognised by its type alone, which is why the names
    ''' array is still needed for the rest.
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' For a caption "Region" with a Style, Items = {"Region", styleObj} pairs with names that
    ''' select Caption, then Style.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType106
    
    ''' <summary>
    ''' Attributes of the legend title element that no property maps.
    ''' </summary>
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("TitleSeparator", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("TitleSeparatorColor", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlAnyElementAttribute(),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Caption", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Style", GetType(StyleType))>  _
    Public Property Items() As Object()
        Get
            ' This object is reached from MapLegendType, whose Items holds it under the
            ' MapLegendTitle name.
            Return Me.itemsField
        End Get
        Set
            ' Assigning Nothing removes every child element from the written legend title,
            ' including unrecognised ones captured as XmlElement.
            Me.itemsField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType106()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            ' Keep the length equal to Items. When both arrays are Nothing, the element is written
            ' with no children.
            Me.itemsElementNameField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapLegendType
    
    ''' <summary>
    ''' Legend settings in document order. Text-like values such as Layout, MinFontSize or
    ''' InterlacedRowsColor stay strings, while MapLegendTitle, MapSize, MapLocation, Style and
    ''' ActionInfo are nested objects.
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' Parallel element names for itemsField. They are needed because, for example, TopMargin and
    ''' BottomMargin values are both plain strings, and only this array records which is which.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType107
    
    ''' <summary>
    ''' Legend identifier, carried as the Name attribute rather than as a child element.
    ''' </summary>
    Private nameField As String
    
    ''' <summary>
    ''' Extra attributes beyond Name, kept across read and write.
    ''' </summary>
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("Style", GetType(StyleType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("TextWrapThreshold", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("RightMargin", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("BottomMargin", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Position", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapLegendTitle", GetType(MapLegendTitleType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("ZIndex", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("ToolTip", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("TopMargin", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("LeftMargin", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Layout", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MinFontSize", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapSize", GetType(MapSizeType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapLocation", GetType(MapLocationType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("EquallySpacedItems", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DockOutsideViewport", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Hidden", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("InterlacedRowsColor", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("InterlacedRows", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlAnyElementAttribute(),  _
     Global.System.Xml.Serialization.XmlElementAttribute("ActionInfo", GetType(ActionInfoType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("AutoFitTextDisabled", GetType(System.String))>  _
    Public Property Items() As Object()
        Get
            ' No property exposes a single setting directly. To find one, scan ItemsElementName
            ' for its name and read Items at the same index.
            Return Me.itemsField
        End Get
        Set
            ' A name may appear zero, one or several times in the array, and nothing here limits
            ' how often it repeats.
            Me.itemsField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType107()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            ' Replace this together with Items whenever an entry is inserted or removed; otherwise
            ' every later pairing shifts by one.
            Me.itemsElementNameField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAttributeAttribute(DataType:="normalizedString")>  _
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapLegendsType
    
    ''' <summary>
    ''' One entry per MapLegend child element, written back in array order.
    ''' </summary>
    Private mapLegendField() As MapLegendType
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("MapLegend")>  _
    Public Property MapLegend() As MapLegendType()
        Get
            ' Legends are found by indexing this array. Their names live on each
            ' MapLegendType.Name, not in this wrapper.
            Return Me.mapLegendField
        End Get
        Set
            Me.mapLegendField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapLineType
    
    ''' <summary>
    ''' Line content: VectorData and UseCustomLineTemplate as strings, MapFields as a MapFieldsType
    ''' list, MapLineTemplate as a MapLineTemplateType, and any unrecognised elements as XmlElement.
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' Names each entry of itemsField. Two string-typed names share this array, so an item's type
    ''' alone does not say which one it is.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType102
    
    ''' <summary>
    ''' Attributes of the line element that no property maps.
    ''' </summary>
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("MapFields", GetType(MapFieldsType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapLineTemplate", GetType(MapLineTemplateType)),  _
     Global.System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlAnyElementAttribute(),  _
     Global.System.Xml.Serialization.XmlElementAttribute("UseCustomLineTemplate", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("VectorData", GetType(System.String))>  _
    Public Property Items() As Object()
        Get
            ' To read the line template, find the index whose name selects MapLineTemplate and
            ' cast Items at that index to MapLineTemplateType.
            Return Me.itemsField
        End Get
        Set
            ' VectorData is stored as text exactly as read; this class neither decodes nor checks
            ' it.
            Me.itemsField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType102()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            ' Keep this the same length as Items. Entries pair strictly by position.
            Me.itemsElementNameField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapFieldsType
    
    ''' <summary>
    ''' Each entry becomes a MapField child, and each field carries its own name and value inside
    ''' its Items.
    ''' </summary>
    Private mapFieldField() As MapFieldType
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("MapField")>  _
    Public Property MapField() As MapFieldType()
        Get
            ' Returns the array as held, or Nothing when no array has been assigned.
            Return Me.mapFieldField
        End Get
        Set
            Me.mapFieldField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapFieldType
    
    ''' <summary>
    ''' Holds Name and Value child elements, both strings. For a field named Region with value
    ''' North, Items is {"Region","North"}.
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' Tells Name from Value for each Items entry, since both are String and the object type gives
    ''' no hint. Swapping two names here swaps name and value in the written XML.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType96
    
    ''' <summary>
    ''' Attributes of the field element that no property maps.
    ''' </summary>
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("Name", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlAnyElementAttribute(),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Value", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            ' Here Name is a child element held in Items, unlike MapTitleType and MapLegendType,
            ' where Name is an attribute property.
            Me.itemsField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType96()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapLineTemplateType
    
    ''' <summary>
    ''' Template settings for a line. ToolTip, Label, Width, OffsetX, OffsetY and similar values are
    ''' strings, Style and ActionInfo are objects, and DataElementOutput is an enum value.
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' Parallel names. OffsetX and OffsetY are both strings, so this array is the only record of
    ''' which offset an entry belongs to.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType101
    
    ''' <summary>
    ''' Attributes of the template element that no property maps.
    ''' </summary>
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("ToolTip", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Style", GetType(StyleType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("OffsetY", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Width", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Hidden", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DataElementOutput", GetType(MapLineTemplateTypeDataElementOutput)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("OffsetX", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Label", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DataElementName", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlAnyElementAttribute(),  _
     Global.System.Xml.Serialization.XmlElementAttribute("LabelPlacement", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DataElementLabel", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("ActionInfo", GetType(ActionInfoType))>  _
    Public Property Items() As Object()
        Get
            ' DataElementOutput entries are MapLineTemplateTypeDataElementOutput values rather
            ' than strings, so reading fails on text that matches none of that enum's XML names.
            Return Me.itemsField
        End Get
        Set
            ' An entry paired with DataElementOutput must be of that enum type; a string stored
            ' there cannot be serialized.
            Me.itemsField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType101()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapLinesType
    
    ''' <summary>
    ''' Each entry is one MapLine element, written in array order.
    ''' </summary>
    Private mapLineField() As MapLineType
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("MapLine")>  _
    Public Property MapLine() As MapLineType()
        Get
            ' The live array; each MapLineType in it holds its own fields and template.
            Return Me.mapLineField
        End Get
        Set
            Me.mapLineField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapLineRulesType
    
    ''' <summary>
    ''' Rule objects of four distinct types, with no names array. Each listed element name maps to
    ''' its own class, so an entry's runtime type alone decides whether it is written as
    ''' MapColorRangeRule, MapColorPaletteRule, MapSizeRule or MapCustomColorRule.
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' Attributes of the rules element that no property maps.
    ''' </summary>
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("MapColorRangeRule", GetType(MapColorRangeRuleType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapColorPaletteRule", GetType(MapColorPaletteRuleType)),  _
     Global.System.Xml.Serialization.XmlAnyElementAttribute(),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapSizeRule", GetType(MapSizeRuleType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapCustomColorRule", GetType(MapCustomColorRuleType))>  _
    Public Property Items() As Object()
        Get
            ' Check each entry with TypeOf to find which rule it is. Unrecognised child elements
            ' appear as XmlElement.
            Return Me.itemsField
        End Get
        Set
            ' An object whose type is none of the four rule classes and not XmlElement cannot be
            ' serialized.
            Me.itemsField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapColorPaletteRuleType
    
    ''' <summary>
    ''' Palette rule settings. DataValue, Palette, BucketCount, StartValue, EndValue,
    ''' DistributionType and the legend texts are strings, MapBuckets is a MapBucketsType, and
    ''' DataElementOutput is an enum.
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' Pairs names with itemsField. StartValue and EndValue are both strings, so a rule with
    ''' StartValue "0" and EndValue "100" has Items {"0","100"}, and only this array says which
    ''' bound is which.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType90
    
    ''' <summary>
    ''' Attributes of the palette rule element that no property maps.
    ''' </summary>
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("LegendText", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("LegendName", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapBuckets", GetType(MapBucketsType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("StartValue", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("ShowInColorScale", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("Palette", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DataElementName", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DataElementOutput", GetType(MapColorPaletteRuleTypeDataElementOutput)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DataValue", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("BucketCount", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DistributionType", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlAnyElementAttribute(),  _
     Global.System.Xml.Serialization.XmlElementAttribute("EndValue", GetType(System.String))>  _
    Public Property Items() As Object()
        Get
            ' BucketCount is held as text, so the caller must parse any count. This class does not
            ' compare it with the number of MapBucket entries under MapBuckets.
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType90()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapBucketsType
    
    ''' <summary>
    ''' Buckets in document order. A MapBucketsType appears inside the palette, range and custom
    ''' color rules.
    ''' </summary>
    Private mapBucketField() As MapBucketType
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("MapBucket")>  _
    Public Property MapBucket() As MapBucketType()
        Get
            ' Returns the array as held; bucket ranges are neither sorted nor checked for overlap
            ' here.
            Return Me.mapBucketField
        End Get
        Set
            Me.mapBucketField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapBucketType
    
    ''' <summary>
    ''' StartValue and EndValue of one bucket as raw text, for example {"0","50"} for a bucket from
    ''' 0 to 50, with unrecognised children kept as XmlElement.
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' Distinguishes StartValue from EndValue for each entry. If EndValue is omitted, Items has one
    ''' entry and this array has one name.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType88
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyElementAttribute(),  _
     Global.System.Xml.Serialization.XmlElementAttribute("StartValue", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("EndValue", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")>  _
    Public Property Items() As Object()
        Get
            ' Bounds are strings, so any numeric comparison needs parsing by the caller.
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType88()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapColorRangeRuleType
    
    ''' <summary>
    ''' Range rule settings. StartColor, MiddleColor and EndColor sit beside the same string values
    ''' the palette rule uses, and MapBuckets holds explicit buckets.
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' Names for each entry. With three color strings in one array, Items {"Red","Yellow","Green"}
    ''' needs StartColor, MiddleColor and EndColor at the same indexes to keep the gradient order.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType89
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyElementAttribute(),  _
     Global.System.Xml.Serialization.XmlElementAttribute("ShowInColorScale", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MiddleColor", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlElementAttribute("EndValue", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("StartColor", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("StartValue", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapBuckets", GetType(MapBucketsType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DataValue", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DistributionType", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DataElementOutput", GetType(MapColorRangeRuleTypeDataElementOutput)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DataElementName", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("LegendText", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("BucketCount", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("EndColor", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("LegendName", GetType(System.String))>  _
    Public Property Items() As Object()
        Get
            ' To change only the middle color, find the MiddleColor index in ItemsElementName and
            ' replace Items at that index, so the array lengths stay equal.
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType89()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

'''<remarks/>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 Global.System.SerializableAttribute(),  _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Partial Public Class MapCustomColorRuleType
    
    ''' <summary>
    ''' Custom color rule settings. MapCustomColors is a nested MapCustomColorsType object,
    ''' alongside MapBuckets and string values such as BucketCount and DataValue.
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' Element name for each itemsField entry, kept at the same length as that array.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType91
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("EndValue", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("LegendText", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DistributionType", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("LegendName", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapBuckets", GetType(MapBucketsType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("StartValue", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlElementAttribute("MapCustomColors", GetType(MapCustomColorsType)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("ShowInColorScale", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("BucketCount", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlAnyElementAttribute(),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DataElementName", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DataValue", GetType(System.String)),  _
     Global.System.Xml.Serialization.XmlElementAttribute("DataElementOutput", GetType(MapCustomColorRuleTypeDataElementOutput))>  _
    Public Property Items() As Object()
        Get
            ' DataElementOutput here is MapCustomColorRuleTypeDataElementOutput, a separate enum
            ' from those the other rule classes use, and the serializer expects that exact type
            ' for this name.
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlElementAttribute("ItemsElementName"),  _
     Global.System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType91()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

#End Region
End Namespace
