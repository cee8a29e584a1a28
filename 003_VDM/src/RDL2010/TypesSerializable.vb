' Defines classes that map report gauge XML elements onto objects for
' System.Xml.Serialization.XmlSerializer; the elements covered are linear pointers, input values,
' pointer images, thermometers, scale pins and labels, scale ranges, numeric indicators and radial
' gauge lists. Collection classes hold a flat array of one child type. Element classes keep their
' children in an Object array paired index-by-index with an enum array that names the element each
' entry came from. Unknown child elements and attributes are captured instead of dropped, so a
' document that is read and written back keeps content these classes do not model. Every property
' only reads or writes its field, and no member validates or converts values.
Option Strict Off
Option Explicit On

Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace RDL2010

''' <summary>
''' Holds the LinearPointer children of a parent element as one flat array. The array property
''' carries a plain XmlElementAttribute, so the serializer reads repeated sibling LinearPointer
''' elements straight into it with no wrapper element; three such siblings give an array of length
''' 3. Any attribute on the element that no property claims lands in AnyAttr.
''' </summary>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 SerializableAttribute(),  _
 DebuggerStepThroughAttribute(),  _
 DesignerCategoryAttribute("code"),  _
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Class LinearPointersType
    
    ''' <summary>
    ''' Nothing unless assigned or filled during reading; while it is Nothing the serializer writes
    ''' no LinearPointer elements.
    ''' </summary>
    Private linearPointerField() As LinearPointerType
    
    ''' <summary>
    ''' Backing store for attributes that no other property maps; Nothing when there are none.
    ''' </summary>
    Private anyAttrField() As System.Xml.XmlAttribute
    
    <XmlElementAttribute("LinearPointer")>  _
    Public Property LinearPointer() As LinearPointerType()
        Get
            ' Returns the stored array itself, not a copy, so editing its elements changes what is
            ' later serialized.
            Return Me.linearPointerField
        End Get
        Set
            ' Assigning replaces the whole list; the previous array is no longer referenced by
            ' this instance.
            Me.linearPointerField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Collects each attribute of this element that no other property claims and keeps it for the
    ''' round trip; on write these attributes are emitted again unchanged.
    ''' </summary>
    <XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

''' <summary>
''' Describes one linear pointer. Its child elements can arrive in mixed order and several share the
''' String type, so they are kept in Items with ItemsElementName naming each one. For example,
''' reading &lt;Width&gt;5&lt;/Width&gt; followed by a Style element gives Items = {"5", a StyleType
''' instance} and ItemsElementName = {Width, Style}. Name is read from an attribute, not from a
''' child element.
''' </summary>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 SerializableAttribute(),  _
 DebuggerStepThroughAttribute(),  _
 DesignerCategoryAttribute("code"),  _
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Class LinearPointerType
    
    ''' <summary>
    ''' Child values in document order: a String for scalar elements, a typed object for nested
    ''' ones, or an XmlElement for an unrecognised child picked up through XmlAnyElementAttribute.
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' Parallel to itemsField, so entry i names the element for item i. When building an instance
    ''' by hand, keep both arrays the same length, because the serializer looks up each item's tag
    ''' here.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType63
    
    ''' <summary>
    ''' Holds the Name attribute's text; it stays Nothing when the attribute is absent.
    ''' </summary>
    Private nameField As String
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    ''' <summary>
    ''' The choice identifier is needed because BarStart, Hidden, Width and the other String
    ''' elements cannot be told apart by type alone; the serializer takes each tag from
    ''' ItemsElementName at the same index. Elements missing from this list still match
    ''' XmlAnyElementAttribute and are kept.
    ''' </summary>
    <XmlAnyElementAttribute(),  _
     XmlElementAttribute("ActionInfo", GetType(ActionInfoType)),  _
     XmlElementAttribute("BarStart", GetType(String)),  _
     XmlElementAttribute("DistanceFromScale", GetType(String)),  _
     XmlElementAttribute("GaugeInputValue", GetType(GaugeInputValueType)),  _
     XmlElementAttribute("Hidden", GetType(String)),  _
     XmlElementAttribute("MarkerLength", GetType(String)),  _
     XmlElementAttribute("MarkerStyle", GetType(String)),  _
     XmlElementAttribute("Placement", GetType(String)),  _
     XmlElementAttribute("PointerImage", GetType(PointerImageType)),  _
     XmlElementAttribute("SnappingEnabled", GetType(String)),  _
     XmlElementAttribute("SnappingInterval", GetType(String)),  _
     XmlElementAttribute("Style", GetType(StyleType)),  _
     XmlElementAttribute("Thermometer", GetType(ThermometerType)),  _
     XmlElementAttribute("ToolTip", GetType(String)),  _
     XmlElementAttribute("Type", GetType(String)),  _
     XmlElementAttribute("Width", GetType(String)),  _
     XmlChoiceIdentifierAttribute("ItemsElementName")>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            ' Replacing Items does not touch ItemsElementName, so assign both together to keep the
            ' indexes aligned.
            Me.itemsField = value
        End Set
    End Property
    
    ''' <summary>
    ''' XmlIgnoreAttribute keeps this enum array out of the XML itself. It exists only to label
    ''' Items, and the serializer fills it during reading.
    ''' </summary>
    <XmlElementAttribute("ItemsElementName"),  _
     XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType63()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Read from and written to a Name attribute typed as normalizedString; when the value is
    ''' Nothing, the attribute is omitted on write.
    ''' </summary>
    <XmlAttributeAttribute(DataType:="normalizedString")>  _
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property
    
    <XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

''' <summary>
''' Describes a value fed to a gauge, with optional scaling elements such as Multiplier,
''' AddConstant, MinPercent and MaxPercent. As in the other element classes, entries are stored in
''' Items and their element names in ItemsElementName at matching indexes. All scalars stay strings
''' exactly as read, so callers must parse any numeric meaning themselves.
''' </summary>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 SerializableAttribute(),  _
 DebuggerStepThroughAttribute(),  _
 DesignerCategoryAttribute("code"),  _
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Class GaugeInputValueType
    
    ''' <summary>
    ''' Entries are mostly Strings; apart from captured unknown elements, DataElementOutput is the
    ''' only typed entry.
    ''' </summary>
    Private itemsField() As Object
    
    ''' <summary>
    ''' Same length and order as itemsField; entry i tells which of the listed element names item i
    ''' uses.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType48
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    ''' <summary>
    ''' Value, Formula, Multiplier and the other strings share one CLR type, so the tag comes from
    ''' the name array. For example, Items = {"1.5"} with ItemsElementName = {Multiplier} is written
    ''' as &lt;Multiplier&gt;1.5&lt;/Multiplier&gt;. If that slot is missing or mismatched, the
    ''' serializer has no tag to write for the item.
    ''' </summary>
    <XmlAnyElementAttribute(),  _
     XmlElementAttribute("AddConstant", GetType(String)),  _
     XmlElementAttribute("DataElementName", GetType(String)),  _
     XmlElementAttribute("DataElementOutput", GetType(GaugeInputValueTypeDataElementOutput)),  _
     XmlElementAttribute("Formula", GetType(String)),  _
     XmlElementAttribute("MaxPercent", GetType(String)),  _
     XmlElementAttribute("MinPercent", GetType(String)),  _
     XmlElementAttribute("Multiplier", GetType(String)),  _
     XmlElementAttribute("Value", GetType(String)),  _
     XmlChoiceIdentifierAttribute("ItemsElementName")>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            ' Assign a matching ItemsElementName array whenever this array is replaced or resized.
            Me.itemsField = value
        End Set
    End Property
    
    <XmlElementAttribute("ItemsElementName"),  _
     XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType48()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    <XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

''' <summary>
''' Describes an image drawn for a pointer: its source, value, MIME type, offsets and colour
''' settings, stored as paired Items and ItemsElementName arrays. OffsetX and OffsetY are declared
''' with DataType normalizedString, so the serializer treats their text as that XML Schema type
''' rather than as a plain string.
''' </summary>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 SerializableAttribute(),  _
 DebuggerStepThroughAttribute(),  _
 DesignerCategoryAttribute("code"),  _
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Class PointerImageType
    
    ''' <summary>
    ''' Every listed element here maps to String, so apart from captured unknown elements each entry
    ''' is text and only ItemsElementName tells them apart.
    ''' </summary>
    Private itemsField() As Object
    
    Private itemsElementNameField() As ItemsChoiceType56
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    ''' <summary>
    ''' Value and Source are both strings, so an entry's meaning comes only from its matching
    ''' ItemsElementName slot; swapping two slots swaps their meaning on write.
    ''' </summary>
    <XmlAnyElementAttribute(),  _
     XmlElementAttribute("HueColor", GetType(String)),  _
     XmlElementAttribute("MIMEType", GetType(String)),  _
     XmlElementAttribute("OffsetX", GetType(String), DataType:="normalizedString"),  _
     XmlElementAttribute("OffsetY", GetType(String), DataType:="normalizedString"),  _
     XmlElementAttribute("Source", GetType(String)),  _
     XmlElementAttribute("Transparency", GetType(String)),  _
     XmlElementAttribute("TransparentColor", GetType(String)),  _
     XmlElementAttribute("Value", GetType(String)),  _
     XmlChoiceIdentifierAttribute("ItemsElementName")>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            ' Items and ItemsElementName are independent fields; replacing one leaves the other as
            ' it was.
            Me.itemsField = value
        End Set
    End Property
    
    <XmlElementAttribute("ItemsElementName"),  _
     XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType56()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    <XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

''' <summary>
''' Describes the thermometer shape of a linear pointer: bulb offset, bulb size, thermometer style
''' and a nested Style. It appears as the Thermometer entry in LinearPointerType.Items.
''' </summary>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 SerializableAttribute(),  _
 DebuggerStepThroughAttribute(),  _
 DesignerCategoryAttribute("code"),  _
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Class ThermometerType
    
    ''' <summary>
    ''' Holds BulbOffset, BulbSize and ThermometerStyle as strings and Style as a StyleType
    ''' instance, in document order.
    ''' </summary>
    Private itemsField() As Object
    
    Private itemsElementNameField() As ItemsChoiceType62
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    <XmlAnyElementAttribute(),  _
     XmlElementAttribute("BulbOffset", GetType(String)),  _
     XmlElementAttribute("BulbSize", GetType(String)),  _
     XmlElementAttribute("Style", GetType(StyleType)),  _
     XmlElementAttribute("ThermometerStyle", GetType(String)),  _
     XmlChoiceIdentifierAttribute("ItemsElementName")>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            ' A new Items array needs a matching ItemsElementName array, or the indexes no longer
            ' line up.
            Me.itemsField = value
        End Set
    End Property
    
    <XmlElementAttribute("ItemsElementName"),  _
     XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType62()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    <XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

''' <summary>
''' Describes a pin at one end of a gauge scale: its placement, shape and gradient settings, plus an
''' optional PinLabel and a TickMarkImage. TickMarkImage is typed as TopImageType rather than
''' PointerImageType. Children use the same Items and ItemsElementName pairing as the other element
''' classes.
''' </summary>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 SerializableAttribute(),  _
 DebuggerStepThroughAttribute(),  _
 DesignerCategoryAttribute("code"),  _
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Class ScalePinType
    
    Private itemsField() As Object
    
    Private itemsElementNameField() As ItemsChoiceType55
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    ''' <summary>
    ''' Only PinLabel, Style and TickMarkImage map to object types. Every other listed element
    ''' arrives as a String, so its meaning comes from ItemsElementName alone.
    ''' </summary>
    <XmlAnyElementAttribute(),  _
     XmlElementAttribute("DistanceFromScale", GetType(String)),  _
     XmlElementAttribute("Enable", GetType(String)),  _
     XmlElementAttribute("EnableGradient", GetType(String)),  _
     XmlElementAttribute("GradientDensity", GetType(String)),  _
     XmlElementAttribute("Hidden", GetType(String)),  _
     XmlElementAttribute("Length", GetType(String)),  _
     XmlElementAttribute("Location", GetType(String)),  _
     XmlElementAttribute("PinLabel", GetType(PinLabelType)),  _
     XmlElementAttribute("Placement", GetType(String)),  _
     XmlElementAttribute("Shape", GetType(String)),  _
     XmlElementAttribute("Style", GetType(StyleType)),  _
     XmlElementAttribute("TickMarkImage", GetType(TopImageType)),  _
     XmlElementAttribute("Width", GetType(String)),  _
     XmlChoiceIdentifierAttribute("ItemsElementName")>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = value
        End Set
    End Property
    
    <XmlElementAttribute("ItemsElementName"),  _
     XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType55()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    <XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

''' <summary>
''' Describes the label attached to a scale pin: its text, placement, rotation, font angle and
''' style. It appears as the PinLabel entry in ScalePinType.Items and uses the same paired-array
''' form.
''' </summary>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 SerializableAttribute(),  _
 DebuggerStepThroughAttribute(),  _
 DesignerCategoryAttribute("code"),  _
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Class PinLabelType
    
    Private itemsField() As Object
    
    Private itemsElementNameField() As ItemsChoiceType54
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    ''' <summary>
    ''' Text and the other settings are held verbatim as strings; an empty Text element is read as
    ''' an empty string rather than Nothing.
    ''' </summary>
    <XmlAnyElementAttribute(),  _
     XmlElementAttribute("AllowUpsideDown", GetType(String)),  _
     XmlElementAttribute("DistanceFromScale", GetType(String)),  _
     XmlElementAttribute("FontAngle", GetType(String)),  _
     XmlElementAttribute("Placement", GetType(String)),  _
     XmlElementAttribute("RotateLabel", GetType(String)),  _
     XmlElementAttribute("Style", GetType(StyleType)),  _
     XmlElementAttribute("Text", GetType(String)),  _
     XmlElementAttribute("UseFontPercent", GetType(String)),  _
     XmlChoiceIdentifierAttribute("ItemsElementName")>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = value
        End Set
    End Property
    
    <XmlElementAttribute("ItemsElementName"),  _
     XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType54()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    <XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

''' <summary>
''' Describes how labels along a gauge scale are drawn: interval, offset, placement, rotation and
''' whether end labels show. It uses the paired Items and ItemsElementName arrays and, unlike
''' ScaleRangeType and NumericIndicatorType, has no Name attribute.
''' </summary>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 SerializableAttribute(),  _
 DebuggerStepThroughAttribute(),  _
 DesignerCategoryAttribute("code"),  _
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Class ScaleLabelsType
    
    Private itemsField() As Object
    
    Private itemsElementNameField() As ItemsChoiceType50
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    ''' <summary>
    ''' Interval and IntervalOffset stay text; no conversion or range check happens here.
    ''' </summary>
    <XmlAnyElementAttribute(),  _
     XmlElementAttribute("AllowUpsideDown", GetType(String)),  _
     XmlElementAttribute("DistanceFromScale", GetType(String)),  _
     XmlElementAttribute("FontAngle", GetType(String)),  _
     XmlElementAttribute("Hidden", GetType(String)),  _
     XmlElementAttribute("Interval", GetType(String)),  _
     XmlElementAttribute("IntervalOffset", GetType(String)),  _
     XmlElementAttribute("Placement", GetType(String)),  _
     XmlElementAttribute("RotateLabels", GetType(String)),  _
     XmlElementAttribute("ShowEndLabels", GetType(String)),  _
     XmlElementAttribute("Style", GetType(StyleType)),  _
     XmlElementAttribute("UseFontPercent", GetType(String)),  _
     XmlChoiceIdentifierAttribute("ItemsElementName")>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            Me.itemsField = value
        End Set
    End Property
    
    <XmlElementAttribute("ItemsElementName"),  _
     XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType50()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    <XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

''' <summary>
''' Wraps a list of ScaleRange elements as a flat array, the same way LinearPointersType wraps
''' pointers, and keeps unmapped attributes in AnyAttr.
''' </summary>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 SerializableAttribute(),  _
 DebuggerStepThroughAttribute(),  _
 DesignerCategoryAttribute("code"),  _
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Class ScaleRangesType
    
    ''' <summary>
    ''' Each entry is one ScaleRange element, in document order.
    ''' </summary>
    Private scaleRangeField() As ScaleRangeType
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    <XmlElementAttribute("ScaleRange")>  _
    Public Property ScaleRange() As ScaleRangeType()
        Get
            Return Me.scaleRangeField
        End Get
        Set
            Me.scaleRangeField = value
        End Set
    End Property
    
    <XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

''' <summary>
''' Describes a coloured band along a gauge scale between StartValue and EndValue, each a
''' GaugeInputValueType, with start and end widths, in-range colours and an optional action. Name
''' comes from an attribute; children use the paired Items and ItemsElementName arrays.
''' </summary>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 SerializableAttribute(),  _
 DebuggerStepThroughAttribute(),  _
 DesignerCategoryAttribute("code"),  _
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Class ScaleRangeType
    
    Private itemsField() As Object
    
    Private itemsElementNameField() As ItemsChoiceType49
    
    Private nameField As String
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    ''' <summary>
    ''' StartValue and EndValue both map to GaugeInputValueType, so, like the string elements, they
    ''' are told apart only by the matching ItemsElementName entry. With ItemsElementName =
    ''' {EndValue, StartValue}, the first item is written as EndValue.
    ''' </summary>
    <XmlAnyElementAttribute(),  _
     XmlElementAttribute("ActionInfo", GetType(ActionInfoType)),  _
     XmlElementAttribute("BackgroundGradientType", GetType(String)),  _
     XmlElementAttribute("DistanceFromScale", GetType(String)),  _
     XmlElementAttribute("EndValue", GetType(GaugeInputValueType)),  _
     XmlElementAttribute("EndWidth", GetType(String)),  _
     XmlElementAttribute("Hidden", GetType(String)),  _
     XmlElementAttribute("InRangeBarPointerColor", GetType(String)),  _
     XmlElementAttribute("InRangeLabelColor", GetType(String)),  _
     XmlElementAttribute("InRangeTickMarksColor", GetType(String)),  _
     XmlElementAttribute("Placement", GetType(String)),  _
     XmlElementAttribute("StartValue", GetType(GaugeInputValueType)),  _
     XmlElementAttribute("StartWidth", GetType(String)),  _
     XmlElementAttribute("Style", GetType(StyleType)),  _
     XmlElementAttribute("ToolTip", GetType(String)),  _
     XmlChoiceIdentifierAttribute("ItemsElementName")>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            ' Keep ItemsElementName the same length as this array whenever it is reassigned.
            Me.itemsField = value
        End Set
    End Property
    
    <XmlElementAttribute("ItemsElementName"),  _
     XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType49()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    <XmlAttributeAttribute(DataType:="normalizedString")>  _
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property
    
    <XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

''' <summary>
''' Collects NumericIndicator children as a flat array and keeps unknown attributes in AnyAttr.
''' </summary>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 SerializableAttribute(),  _
 DebuggerStepThroughAttribute(),  _
 DesignerCategoryAttribute("code"),  _
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Class NumericIndicatorsType
    
    Private numericIndicatorField() As NumericIndicatorType
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    <XmlElementAttribute("NumericIndicator")>  _
    Public Property NumericIndicator() As NumericIndicatorType()
        Get
            Return Me.numericIndicatorField
        End Get
        Set
            Me.numericIndicatorField = value
        End Set
    End Property
    
    <XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

''' <summary>
''' Describes a numeric indicator. Its settings cover digit count and colours, position (Left, Top,
''' Width, Height, ZIndex), minimum, maximum and input values, display switches and a nested
''' NumericIndicatorRanges list. Despite the long element list it uses the same paired-array layout,
''' so a caller finds a setting by scanning ItemsElementName for its name and reading Items at that
''' index.
''' </summary>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 SerializableAttribute(),  _
 DebuggerStepThroughAttribute(),  _
 DesignerCategoryAttribute("code"),  _
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Class NumericIndicatorType
    
    Private itemsField() As Object
    
    ''' <summary>
    ''' Entry i names the element for Items(i). With 32 possible names, finding a setting is a
    ''' linear scan, and a name may occur more than once because nothing here rejects duplicates.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType67
    
    Private nameField As String
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    ''' <summary>
    ''' GaugeInputValue, MaximumValue and MinimumValue all map to GaugeInputValueType, and most
    ''' other elements map to String, so an entry's type never identifies it on its own.
    ''' </summary>
    <XmlAnyElementAttribute(),  _
     XmlElementAttribute("ActionInfo", GetType(ActionInfoType)),  _
     XmlElementAttribute("DecimalDigitColor", GetType(String)),  _
     XmlElementAttribute("DecimalDigits", GetType(String)),  _
     XmlElementAttribute("DigitColor", GetType(String)),  _
     XmlElementAttribute("Digits", GetType(String)),  _
     XmlElementAttribute("GaugeInputValue", GetType(GaugeInputValueType)),  _
     XmlElementAttribute("Height", GetType(String)),  _
     XmlElementAttribute("Hidden", GetType(String)),  _
     XmlElementAttribute("IndicatorStyle", GetType(String)),  _
     XmlElementAttribute("LedDimColor", GetType(String)),  _
     XmlElementAttribute("Left", GetType(String)),  _
     XmlElementAttribute("MaximumValue", GetType(GaugeInputValueType)),  _
     XmlElementAttribute("MinimumValue", GetType(GaugeInputValueType)),  _
     XmlElementAttribute("Multiplier", GetType(String)),  _
     XmlElementAttribute("NumericIndicatorRanges", GetType(NumericIndicatorRangesType)),  _
     XmlElementAttribute("OffString", GetType(String)),  _
     XmlElementAttribute("OutOfRangeString", GetType(String)),  _
     XmlElementAttribute("ParentItem", GetType(String)),  _
     XmlElementAttribute("ResizeMode", GetType(String)),  _
     XmlElementAttribute("SeparatorColor", GetType(String)),  _
     XmlElementAttribute("SeparatorWidth", GetType(String)),  _
     XmlElementAttribute("ShowDecimalPoint", GetType(String)),  _
     XmlElementAttribute("ShowLeadingZeros", GetType(String)),  _
     XmlElementAttribute("ShowSign", GetType(String)),  _
     XmlElementAttribute("SnappingEnabled", GetType(String)),  _
     XmlElementAttribute("SnappingInterval", GetType(String)),  _
     XmlElementAttribute("Style", GetType(StyleType)),  _
     XmlElementAttribute("ToolTip", GetType(String)),  _
     XmlElementAttribute("Top", GetType(String)),  _
     XmlElementAttribute("UseFontPercent", GetType(String)),  _
     XmlElementAttribute("Width", GetType(String)),  _
     XmlElementAttribute("ZIndex", GetType(String)),  _
     XmlChoiceIdentifierAttribute("ItemsElementName")>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            ' Replacing Items leaves ItemsElementName unchanged; update both so the indexes stay
            ' aligned.
            Me.itemsField = value
        End Set
    End Property
    
    <XmlElementAttribute("ItemsElementName"),  _
     XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType67()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    <XmlAttributeAttribute(DataType:="normalizedString")>  _
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property
    
    <XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

''' <summary>
''' Collects the NumericIndicatorRange children of a numeric indicator as a flat array. It appears
''' as the NumericIndicatorRanges entry in NumericIndicatorType.Items.
''' </summary>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 SerializableAttribute(),  _
 DebuggerStepThroughAttribute(),  _
 DesignerCategoryAttribute("code"),  _
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Class NumericIndicatorRangesType
    
    Private numericIndicatorRangeField() As NumericIndicatorRangeType
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    <XmlElementAttribute("NumericIndicatorRange")>  _
    Public Property NumericIndicatorRange() As NumericIndicatorRangeType()
        Get
            Return Me.numericIndicatorRangeField
        End Get
        Set
            Me.numericIndicatorRangeField = value
        End Set
    End Property
    
    <XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

''' <summary>
''' Describes one value range of a numeric indicator: start and end values, the digit colours to use
''' inside that range, and a Name attribute.
''' </summary>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 SerializableAttribute(),  _
 DebuggerStepThroughAttribute(),  _
 DesignerCategoryAttribute("code"),  _
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Class NumericIndicatorRangeType
    
    Private itemsField() As Object
    
    Private itemsElementNameField() As ItemsChoiceType66
    
    Private nameField As String
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    ''' <summary>
    ''' Only four elements are listed; anything else inside a NumericIndicatorRange element is kept
    ''' as an XmlElement entry rather than rejected.
    ''' </summary>
    <XmlAnyElementAttribute(),  _
     XmlElementAttribute("DecimalDigitColor", GetType(String)),  _
     XmlElementAttribute("DigitColor", GetType(String)),  _
     XmlElementAttribute("EndValue", GetType(GaugeInputValueType)),  _
     XmlElementAttribute("StartValue", GetType(GaugeInputValueType)),  _
     XmlChoiceIdentifierAttribute("ItemsElementName")>  _
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set
            ' A reassigned Items array must be paired with a matching ItemsElementName array.
            Me.itemsField = value
        End Set
    End Property
    
    <XmlElementAttribute("ItemsElementName"),  _
     XmlIgnoreAttribute()>  _
    Public Property ItemsElementName() As ItemsChoiceType66()
        Get
            Return Me.itemsElementNameField
        End Get
        Set
            Me.itemsElementNameField = value
        End Set
    End Property
    
    <XmlAttributeAttribute(DataType:="normalizedString")>  _
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property
    
    <XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

''' <summary>
''' Collects RadialGauge children as a flat array, one entry per element in document order, and
''' keeps unmapped attributes in AnyAttr.
''' </summary>
<GeneratedCodeAttribute("xsd", "4.0.30319.33440"),  _
 SerializableAttribute(),  _
 DebuggerStepThroughAttribute(),  _
 DesignerCategoryAttribute("code"),  _
 XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>  _
Public Class RadialGaugesType
    
    Private radialGaugeField() As RadialGaugeType
    
    Private anyAttrField() As System.Xml.XmlAttribute
    
    <XmlElementAttribute("RadialGauge")>  _
    Public Property RadialGauge() As RadialGaugeType()
        Get
            Return Me.radialGaugeField
        End Get
        Set
            Me.radialGaugeField = value
        End Set
    End Property
    
    <XmlAnyAttributeAttribute()>  _
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set
            Me.anyAttrField = value
        End Set
    End Property
End Class

End Namespace
