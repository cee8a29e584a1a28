' Maps the gauge-panel part of a 2010 report definition onto objects that XmlSerializer reads and
' writes, with one class per XML complex type and one property per child element, attribute or
' wildcard. Data flows down from GaugePanelType through its LinearGauges, BackFrame, GaugeImages,
' GaugeLabels and GaugeMember children, then on to scales, custom labels and tick-mark styles,
' each held in an array that the serializer fills in document order. Classes whose children can
' share a CLR type keep two parallel arrays, Items and ItemsElementName. Both must be set together
' with equal length, because the second names the element for each entry of the first. Most
' classes keep unrecognised elements and attributes in wildcard members, so a read-then-write
' round trip keeps them, and every field starts as Nothing until the serializer or a caller
' assigns it.
Option Strict Off
Imports System.Xml.Serialization
Namespace PELLANIA.RDL2010
''' <summary>
''' This is the top of the tree: a gauge panel whose content children, layout values and data
''' bindings all go into the single Items array rather than separate properties. Serializable allows
''' binary serialization as well as XML, DebuggerStepThrough makes the debugger skip these
''' accessors, and XmlType places the type in the 2010 report definition namespace.
''' </summary>
<Serializable()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<DebuggerStepThrough()>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class GaugePanelType
    ''' <summary>
    ''' Holds boxed values of mixed runtime types (String, UInteger, StyleType and the other classes
    ''' listed on Items) in the order the elements appear in the document.
    ''' </summary>
    Private itemsField() As Object
    ''' <summary>
    ''' Runs parallel to itemsField: entry i says which element name itemsField(i) was read from, or
    ''' will be written as.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType73
    ''' <summary>
    ''' When this is Nothing, the Name attribute is left off the written element.
    ''' </summary>
    Private nameField As String
    ''' <summary>
    ''' Receives the attributes on the GaugePanel element that match no declared property, as
    ''' XmlAttribute objects, so they can be written back unchanged.
    ''' </summary>
    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' Only the base Object constructor runs, so every field stays Nothing; XmlSerializer needs
    ''' this public parameterless constructor to create instances while reading.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Each XmlElementAttribute maps one child element name to the CLR type its content is read
    ''' into. Many names share String, and ToolTip shares StringLocIDType with DocumentMapLabel, so
    ''' the runtime type alone cannot identify the element; XmlChoiceIdentifier therefore defers to
    ''' ItemsElementName. ZIndex is read as UInteger, so &lt;ZIndex&gt;3&lt;/ZIndex&gt; becomes a
    ''' boxed UInteger 3 here, and text that is not an unsigned integer makes reading fail.
    ''' XmlAnyElement keeps any child not named here as an XmlElement.
    ''' </summary>
    <XmlElementAttribute("PageBreak", GetType(PageBreakType)),
     XmlElementAttribute("RadialGauges", GetType(RadialGaugesType)),
     XmlElementAttribute("PageName", GetType(String)),
     XmlElementAttribute("RepeatWith", GetType(String)),
     XmlElementAttribute("ShadowIntensity", GetType(String)),
     XmlElementAttribute("Left", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("Height", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("LinearGauges", GetType(LinearGaugesType)),
     XmlElementAttribute("NumericIndicators", GetType(NumericIndicatorsType)),
     XmlElementAttribute("NoRowsMessage", GetType(String)),
     XmlElementAttribute("SortExpressions", GetType(SortExpressionsType)),
     XmlElementAttribute("TopImage", GetType(TopImageType)),
     XmlElementAttribute("Top", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("Visibility", GetType(VisibilityType)),
     XmlElementAttribute("Width", GetType(String), DataType:="normalizedString"),
     XmlElementAttribute("ZIndex", GetType(UInteger)),
     XmlElementAttribute("Style", GetType(StyleType)),
     XmlElementAttribute("StateIndicators", GetType(StateIndicatorsType)),
     XmlElementAttribute("TextAntiAliasingQuality", GetType(String)),
     XmlElementAttribute("ToolTip", GetType(StringLocIDType)),
     XmlChoiceIdentifier("ItemsElementName"),
     XmlElementAttribute("GaugeMember", GetType(GaugeMemberType)),
     XmlElementAttribute("BackFrame", GetType(BackFrameType)),
     XmlElementAttribute("Bookmark", GetType(String)),
     XmlElementAttribute("CustomProperties", GetType(CustomPropertiesType)),
     XmlElementAttribute("AutoLayout", GetType(String)),
     XmlAnyElement(),
     XmlElementAttribute("ActionInfo", GetType(ActionInfoType)),
     XmlElementAttribute("AntiAliasing", GetType(String)),
     XmlElementAttribute("DocumentMapLabel", GetType(StringLocIDType)),
     XmlElementAttribute("Filters", GetType(FiltersType)),
     XmlElementAttribute("GaugeImages", GetType(GaugeImagesType)),
     XmlElementAttribute("GaugeLabels", GetType(GaugeLabelsType)),
     XmlElementAttribute("DataElementName", GetType(String)),
     XmlElementAttribute("DataElementOutput", GetType(GaugePanelTypeDataElementOutput)),
     XmlElementAttribute("DataSetName", GetType(String))>
    Public Property Items() As Object()
        Get
            ' Returns the live array rather than a copy, so changing an entry through the result
            ' changes this object and what gets serialized.
            Return Me.itemsField
        End Get
        Set(value As Object())
            ' Stores the caller's array reference as it is; callers keep ItemsElementName in step
            ' by replacing it at the same time.
            Me.itemsField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore stops this array from being written as an element of its own; the serializer only
    ''' consults it to name each Items entry, and fills it while reading. For example, Items =
    ''' {"Page1", "Intro"} with choices naming PageName and Bookmark writes
    ''' &lt;PageName&gt;Page1&lt;/PageName&gt;&lt;Bookmark&gt;Intro&lt;/Bookmark&gt;. Swapping the
    ''' two choice entries swaps the element names. A length mismatch, or a choice whose mapped type
    ''' differs from the item's type, makes serialization fail.
    ''' </summary>
    <XmlElementAttribute("ItemsElementName"),
     XmlIgnore()>
    Public Property ItemsElementName() As ItemsChoiceType73()
        Get
            ' Like Items, this hands back the stored array itself, so editing it in place retags
            ' the matching Items entries.
            Return Me.itemsElementNameField
        End Get
        Set(value As ItemsChoiceType73())
            Me.itemsElementNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Name is written as an attribute of the element rather than as a child, with the
    ''' normalizedString schema type; because it sits outside Items, it needs no choice entry.
    ''' </summary>
    <XmlAttributeAttribute(DataType:="normalizedString")>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set(value As String)
            Me.nameField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlAnyAttribute routes every attribute other than Name into this array on read and writes
    ''' them back on save; Nothing means there were none.
    ''' </summary>
    <XmlAnyAttribute()>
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
''' Describes the frame drawn around a gauge, reached under BackFrame from both GaugePanelType and
''' LinearGaugeType. It uses the same Items/ItemsElementName pairing as the panel.
''' </summary>
<Serializable()>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<DebuggerStepThrough()>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
Public Class BackFrameType
    ''' <summary>
    ''' Entries are either strings, the three frame-related classes named on Items, or XmlElement
    ''' objects from the wildcard.
    ''' </summary>
    Private itemsField() As Object
    Private itemsElementNameField() As ItemsChoiceType46
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' FrameShape, FrameStyle, FrameWidth and GlassEffect all read as String, so only their choice
    ''' entries tell them apart. FrameImage, Style and FrameBackground each map to a distinct class.
    ''' </summary>
    <XmlElementAttribute("FrameShape", GetType(String)),
     XmlElementAttribute("FrameStyle", GetType(String)),
     XmlElementAttribute("FrameWidth", GetType(String)),
     XmlElementAttribute("GlassEffect", GetType(String)),
     XmlChoiceIdentifier("ItemsElementName"),
     XmlElementAttribute("FrameImage", GetType(FrameImageType)),
     XmlElementAttribute("Style", GetType(StyleType)),
     XmlAnyElement(),
     XmlElementAttribute("FrameBackground", GetType(FrameBackgroundType))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    <XmlElementAttribute("ItemsElementName"),
     XmlIgnore()>
    Public Property ItemsElementName() As ItemsChoiceType46()
        Get
            Return Me.itemsElementNameField
        End Get
        Set(value As ItemsChoiceType46())
            Me.itemsElementNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Unknown attributes on the BackFrame element end up here and are written back on save.
    ''' </summary>
    <XmlAnyAttribute()>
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
''' Holds only Style children, so one element name and one CLR type suffice. No choice array is
''' needed, and there is no wildcard member to capture other children.
''' </summary>
<Serializable()>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
Public Class FrameBackgroundType
    Private itemsField() As StyleType

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Each &lt;Style&gt; child becomes one StyleType entry in document order, so two Style
    ''' children give a two-entry array and none leaves it Nothing.
    ''' </summary>
    <XmlElementAttribute("Style")>
    Public Property Items() As StyleType()
        Get
            Return Me.itemsField
        End Get
        Set(value As StyleType())
            Me.itemsField = value
        End Set
    End Property
End Class

''' <summary>
''' Describes an image used for a frame, reached through BackFrameType.Items under FrameImage.
''' </summary>
<Serializable()>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
<DebuggerStepThrough()>
Public Class FrameImageType
    Private itemsField() As Object
    Private itemsElementNameField() As ItemsChoiceType45
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Every named child here reads as String, so the only non-String entries Items can hold are
    ''' XmlElement objects from the wildcard. Telling Source from Value or MIMEType depends entirely
    ''' on ItemsElementName.
    ''' </summary>
    <XmlElementAttribute("TransparentColor", GetType(String)),
     XmlElementAttribute("Transparency", GetType(String)),
     XmlChoiceIdentifier("ItemsElementName"),
     XmlElementAttribute("Value", GetType(String)),
     XmlElementAttribute("ClipImage", GetType(String)),
     XmlAnyElement(),
     XmlElementAttribute("HueColor", GetType(String)),
     XmlElementAttribute("Source", GetType(String)),
     XmlElementAttribute("MIMEType", GetType(String))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps this out of the output; the serializer reads it entry by entry to pick the
    ''' element name for each string in Items.
    ''' </summary>
    <XmlIgnore(),
     XmlElementAttribute("ItemsElementName")>
    Public Property ItemsElementName() As ItemsChoiceType45()
        Get
            Return Me.itemsElementNameField
        End Get
        Set(value As ItemsChoiceType45())
            Me.itemsElementNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Attributes on FrameImage that match no property are kept here for the round trip.
    ''' </summary>
    <XmlAnyAttribute()>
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
''' Wraps the GaugeImages child of GaugePanelType. An XmlElementAttribute on an array property makes
''' each &lt;GaugeImage&gt; child one entry, with no extra container element, so three children give
''' a three-entry array in document order.
''' </summary>
<Serializable()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
<DebuggerStepThrough()>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
Public Class GaugeImagesType
    Private gaugeImageField() As GaugeImageType
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
        MyBase.New()
    End Sub

    <XmlElementAttribute("GaugeImage")>
    Public Property GaugeImage() As GaugeImageType()
        Get
            ' Returns Nothing when the GaugeImages element had no GaugeImage children, so callers
            ' check before iterating.
            Return Me.gaugeImageField
        End Get
        Set(value As GaugeImageType())
            Me.gaugeImageField = value
        End Set
    End Property

    <XmlAnyAttribute()>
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
''' Describes one image placed on the panel. Its position values (Top, Left, Width, Height, Angle,
''' ZIndex) stay as unparsed strings, unlike GaugePanelType, where ZIndex is converted to UInteger.
''' As a result, no numeric conversion happens when these values are read.
''' </summary>
<Serializable()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
<DebuggerStepThrough()>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
Public Class GaugeImageType
    Private itemsField() As Object
    Private itemsElementNameField() As ItemsChoiceType71
    Private nameField As String
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Every child except ActionInfo reads as String, so ItemsElementName is the only thing that
    ''' distinguishes, say, Top from Left or Hidden from ResizeMode.
    ''' </summary>
    <XmlElementAttribute("TransparentColor", GetType(String)),
     XmlElementAttribute("Transparency", GetType(String)),
     XmlElementAttribute("Top", GetType(String)),
     XmlElementAttribute("Value", GetType(String)),
     XmlChoiceIdentifier("ItemsElementName"),
     XmlElementAttribute("ZIndex", GetType(String)),
     XmlElementAttribute("Width", GetType(String)),
     XmlElementAttribute("Angle", GetType(String)),
     XmlElementAttribute("Hidden", GetType(String)),
     XmlAnyElement(),
     XmlElementAttribute("Height", GetType(String)),
     XmlElementAttribute("ActionInfo", GetType(ActionInfoType)),
     XmlElementAttribute("Left", GetType(String)),
     XmlElementAttribute("Source", GetType(String)),
     XmlElementAttribute("ResizeMode", GetType(String)),
     XmlElementAttribute("ToolTip", GetType(String)),
     XmlElementAttribute("MIMEType", GetType(String)),
     XmlElementAttribute("ParentItem", GetType(String))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    ''' <summary>
    ''' Must list one element name per Items entry in the same order; the serializer uses it only
    ''' while writing and fills it while reading.
    ''' </summary>
    <XmlIgnore(),
     XmlElementAttribute("ItemsElementName")>
    Public Property ItemsElementName() As ItemsChoiceType71()
        Get
            Return Me.itemsElementNameField
        End Get
        Set(value As ItemsChoiceType71())
            Me.itemsElementNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Identifies the image through an attribute on its own element; it is independent of the Items
    ''' and choice arrays.
    ''' </summary>
    <XmlAttributeAttribute(DataType:="normalizedString")>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set(value As String)
            Me.nameField = value
        End Set
    End Property

    <XmlAnyAttribute()>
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
''' Wraps the GaugeLabels child of GaugePanelType. Each &lt;GaugeLabel&gt; child becomes one
''' GaugeLabelType entry, in order.
''' </summary>
<Serializable()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
<DebuggerStepThrough()>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
Public Class GaugeLabelsType
    Private gaugeLabelField() As GaugeLabelType
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
        MyBase.New()
    End Sub

    <XmlElementAttribute("GaugeLabel")>
    Public Property GaugeLabel() As GaugeLabelType()
        Get
            ' Returns the stored array or Nothing; there is no count or lookup by Name, so callers
            ' scan the array themselves.
            Return Me.gaugeLabelField
        End Get
        Set(value As GaugeLabelType())
            Me.gaugeLabelField = value
        End Set
    End Property

    <XmlAnyAttribute()>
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
''' Describes one text label on the panel, laid out like GaugeImageType. Layout values are kept as
''' strings, and Style and ActionInfo are read into their own classes, with each entry tagged by a
''' matching ItemsElementName entry.
''' </summary>
<Serializable()>
<DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
Public Class GaugeLabelType
    Private itemsField() As Object
    Private itemsElementNameField() As ItemsChoiceType72
    Private nameField As String
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Text, UseFontPercent, TextShadowOffset and the position values all share String. For
    ''' example, writing the label text "Speed" takes the string "Speed" in Items and the choice
    ''' naming Text at the same index.
    ''' </summary>
    <XmlElementAttribute("UseFontPercent", GetType(String)),
     XmlElementAttribute("Top", GetType(String)),
     XmlElementAttribute("ToolTip", GetType(String)),
     XmlChoiceIdentifier("ItemsElementName"),
     XmlElementAttribute("ZIndex", GetType(String)),
     XmlElementAttribute("Width", GetType(String)),
     XmlElementAttribute("TextShadowOffset", GetType(String)),
     XmlElementAttribute("Height", GetType(String)),
     XmlElementAttribute("Hidden", GetType(String)),
     XmlAnyElement(),
     XmlElementAttribute("Angle", GetType(String)),
     XmlElementAttribute("ActionInfo", GetType(ActionInfoType)),
     XmlElementAttribute("Style", GetType(StyleType)),
     XmlElementAttribute("ResizeMode", GetType(String)),
     XmlElementAttribute("Text", GetType(String)),
     XmlElementAttribute("Left", GetType(String)),
     XmlElementAttribute("ParentItem", GetType(String))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    <XmlIgnore(),
     XmlElementAttribute("ItemsElementName")>
    Public Property ItemsElementName() As ItemsChoiceType72()
        Get
            Return Me.itemsElementNameField
        End Get
        Set(value As ItemsChoiceType72())
            Me.itemsElementNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as an attribute of GaugeLabel; a value of Nothing omits it.
    ''' </summary>
    <XmlAttributeAttribute(DataType:="normalizedString")>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set(value As String)
            Me.nameField = value
        End Set
    End Property

    <XmlAnyAttribute()>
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
''' Describes a grouping node that can nest: a GaugeMember child maps back to this same class, so
''' the object tree follows the document's nesting depth. Each named child has its own distinct
''' type, so this class needs no ItemsElementName, and the runtime type of each entry identifies its
''' element.
''' </summary>
<Serializable()>
<DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
Public Class GaugeMemberType
    Private itemsField() As Object
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' For example, &lt;GaugeMember&gt;&lt;Group/&gt;&lt;GaugeMember/&gt;&lt;/GaugeMember&gt; reads
    ''' into Items = {GroupType, GaugeMemberType}, and the inner member carries its own Items array.
    ''' On write, each entry's type alone picks its element name, and children not named here are
    ''' kept as XmlElement.
    ''' </summary>
    <XmlAnyElement(),
     XmlElementAttribute("SortExpressions", GetType(SortExpressionsType)),
     XmlElementAttribute("Group", GetType(GroupType)),
     XmlElementAttribute("GaugeMember", GetType(GaugeMemberType))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    ''' <summary>
    ''' Attributes on a GaugeMember element that no property claims are kept here at each nesting
    ''' level.
    ''' </summary>
    <XmlAnyAttribute()>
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
''' Wraps the LinearGauges child of GaugePanelType. Each &lt;LinearGauge&gt; child becomes one
''' LinearGaugeType entry in document order.
''' </summary>
<Serializable()>
<DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
Public Class LinearGaugesType
    Private linearGaugeField() As LinearGaugeType
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
        MyBase.New()
    End Sub

    <XmlElementAttribute("LinearGauge")>
    Public Property LinearGauge() As LinearGaugeType()
        Get
            Return Me.linearGaugeField
        End Get
        Set(value As LinearGaugeType())
            Me.linearGaugeField = value
        End Set
    End Property

    <XmlAnyAttribute()>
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
''' Describes one linear gauge. Its GaugeScales child is read as LinearScalesType, which leads on to
''' the scale, label and tick-mark classes below. BackFrame and TopImage reuse the same classes that
''' GaugePanelType uses.
''' </summary>
<Serializable()>
<DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
Public Class LinearGaugeType
    Private itemsField() As Object
    Private itemsElementNameField() As ItemsChoiceType65
    Private nameField As String
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Orientation, AspectRatio, ClipContent, Hidden and the position values all share String, so
    ''' their entries rely on the parallel ItemsElementName array. GaugeScales, BackFrame, TopImage
    ''' and ActionInfo each map to a distinct class.
    ''' </summary>
    <XmlElementAttribute("ZIndex", GetType(String)),
     XmlChoiceIdentifier("ItemsElementName"),
     XmlElementAttribute("GaugeScales", GetType(LinearScalesType)),
     XmlAnyElement(),
     XmlElementAttribute("Height", GetType(String)),
     XmlElementAttribute("ClipContent", GetType(String)),
     XmlElementAttribute("ActionInfo", GetType(ActionInfoType)),
     XmlElementAttribute("AspectRatio", GetType(String)),
     XmlElementAttribute("BackFrame", GetType(BackFrameType)),
     XmlElementAttribute("Hidden", GetType(String)),
     XmlElementAttribute("Top", GetType(String)),
     XmlElementAttribute("TopImage", GetType(TopImageType)),
     XmlElementAttribute("Width", GetType(String)),
     XmlElementAttribute("ToolTip", GetType(String)),
     XmlElementAttribute("Left", GetType(String)),
     XmlElementAttribute("Orientation", GetType(String)),
     XmlElementAttribute("ParentItem", GetType(String))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    ''' <summary>
    ''' Tags each Items entry with its element name; replace it whenever Items is replaced, keeping
    ''' the same length and order.
    ''' </summary>
    <XmlElementAttribute("ItemsElementName"),
     XmlIgnore()>
    Public Property ItemsElementName() As ItemsChoiceType65()
        Get
            Return Me.itemsElementNameField
        End Get
        Set(value As ItemsChoiceType65())
            Me.itemsElementNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Names this gauge through an attribute on the LinearGauge element; it is not part of Items.
    ''' </summary>
    <XmlAttributeAttribute(DataType:="normalizedString")>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set(value As String)
            Me.nameField = value
        End Set
    End Property

    <XmlAnyAttribute()>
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
''' Wraps the content of a LinearGaugeType's GaugeScales child. Each &lt;LinearScale&gt; child
''' becomes one LinearScaleType entry, in order.
''' </summary>
<Serializable()>
<DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
Public Class LinearScalesType
    Private linearScaleField() As LinearScaleType
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
        MyBase.New()
    End Sub

    <XmlElementAttribute("LinearScale")>
    Public Property LinearScale() As LinearScaleType()
        Get
            Return Me.linearScaleField
        End Get
        Set(value As LinearScaleType())
            Me.linearScaleField = value
        End Set
    End Property

    <XmlAnyAttribute()>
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
''' Describes one scale of a linear gauge, and the class where the choice array matters most. Apart
''' from its many strings, GaugeMajorTickMarks and GaugeMinorTickMarks share GaugeTickMarksType,
''' MinimumPin and MaximumPin share ScalePinType, and MinimumValue and MaximumValue share
''' GaugeInputValueType.
''' </summary>
<Serializable()>
<DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
Public Class LinearScaleType
    Private itemsField() As Object
    Private itemsElementNameField() As ItemsChoiceType64
    Private nameField As String
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' For example, take Items = {a, b}, both GaugeTickMarksType, with choices naming
    ''' GaugeMajorTickMarks then GaugeMinorTickMarks: this writes a as the major marks and b as the
    ''' minor ones. Reversing only the choice array swaps them without touching Items, and the
    ''' Minimum/Maximum pairs behave the same way.
    ''' </summary>
    <XmlElementAttribute("CustomLabels", GetType(CustomLabelsType)),
     XmlElementAttribute("ActionInfo", GetType(ActionInfoType)),
     XmlElementAttribute("GaugePointers", GetType(LinearPointersType)),
     XmlElementAttribute("LogarithmicBase", GetType(String)),
     XmlAnyElement(),
     XmlElementAttribute("EndMargin", GetType(String)),
     XmlElementAttribute("Interval", GetType(String)),
     XmlElementAttribute("IntervalOffset", GetType(String)),
     XmlElementAttribute("Logarithmic", GetType(String)),
     XmlElementAttribute("GaugeMajorTickMarks", GetType(GaugeTickMarksType)),
     XmlElementAttribute("GaugeMinorTickMarks", GetType(GaugeTickMarksType)),
     XmlElementAttribute("Hidden", GetType(String)),
     XmlElementAttribute("ScaleLabels", GetType(ScaleLabelsType)),
     XmlElementAttribute("ToolTip", GetType(String)),
     XmlElementAttribute("Position", GetType(String)),
     XmlElementAttribute("ScaleRanges", GetType(ScaleRangesType)),
     XmlElementAttribute("TickMarksOnTop", GetType(String)),
     XmlElementAttribute("Style", GetType(StyleType)),
     XmlElementAttribute("StartMargin", GetType(String)),
     XmlElementAttribute("Multiplier", GetType(String)),
     XmlElementAttribute("Width", GetType(String)),
     XmlChoiceIdentifier("ItemsElementName"),
     XmlElementAttribute("Reversed", GetType(String)),
     XmlElementAttribute("MaximumPin", GetType(ScalePinType)),
     XmlElementAttribute("MinimumValue", GetType(GaugeInputValueType)),
     XmlElementAttribute("MinimumPin", GetType(ScalePinType)),
     XmlElementAttribute("MaximumValue", GetType(GaugeInputValueType))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    ''' <summary>
    ''' Drives the element name for every Items entry; for same-typed pairs such as the tick marks,
    ''' it is the only record of which one an object is.
    ''' </summary>
    <XmlElementAttribute("ItemsElementName"),
     XmlIgnore()>
    Public Property ItemsElementName() As ItemsChoiceType64()
        Get
            Return Me.itemsElementNameField
        End Get
        Set(value As ItemsChoiceType64())
            Me.itemsElementNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as an attribute of the LinearScale element; Nothing leaves it out.
    ''' </summary>
    <XmlAttributeAttribute(DataType:="normalizedString")>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set(value As String)
            Me.nameField = value
        End Set
    End Property

    <XmlAnyAttribute()>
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
''' Wraps the CustomLabels child of LinearScaleType. Each &lt;CustomLabel&gt; child becomes one
''' CustomLabelType entry, in document order.
''' </summary>
<Serializable()>
<DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
Public Class CustomLabelsType
    Private customLabelField() As CustomLabelType
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
        MyBase.New()
    End Sub

    <XmlElementAttribute("CustomLabel")>
    Public Property CustomLabel() As CustomLabelType()
        Get
            Return Me.customLabelField
        End Get
        Set(value As CustomLabelType())
            Me.customLabelField = value
        End Set
    End Property

    <XmlAnyAttribute()>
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
''' Describes a label placed at a chosen point on a scale. Its TickMarkStyle child leads to
''' TickMarkStyleType, the deepest class in this chain.
''' </summary>
<Serializable()>
<DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
Public Class CustomLabelType
    Private itemsField() As Object
    Private itemsElementNameField() As ItemsChoiceType53
    Private nameField As String
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Text and Value both read as String, so a label reading "Max" at value 100 is stored as two
    ''' strings in Items, told apart only by the choice entries naming Text and Value.
    ''' </summary>
    <XmlElementAttribute("RotateLabel", GetType(String)),
     XmlElementAttribute("Placement", GetType(String)),
     XmlAnyElement(),
     XmlElementAttribute("Style", GetType(StyleType)),
     XmlElementAttribute("DistanceFromScale", GetType(String)),
     XmlElementAttribute("AllowUpsideDown", GetType(String)),
     XmlElementAttribute("Hidden", GetType(String)),
     XmlElementAttribute("FontAngle", GetType(String)),
     XmlChoiceIdentifier("ItemsElementName"),
     XmlElementAttribute("Text", GetType(String)),
     XmlElementAttribute("Value", GetType(String)),
     XmlElementAttribute("TickMarkStyle", GetType(TickMarkStyleType)),
     XmlElementAttribute("UseFontPercent", GetType(String))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    ''' <summary>
    ''' One entry per Items entry, in the same order; the serializer fills it while reading and
    ''' needs it while writing.
    ''' </summary>
    <XmlIgnore(),
     XmlElementAttribute("ItemsElementName")>
    Public Property ItemsElementName() As ItemsChoiceType53()
        Get
            Return Me.itemsElementNameField
        End Get
        Set(value As ItemsChoiceType53())
            Me.itemsElementNameField = value
        End Set
    End Property

    <XmlAttributeAttribute(DataType:="normalizedString")>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set(value As String)
            Me.nameField = value
        End Set
    End Property

    ''' <summary>
    ''' Attributes on CustomLabel that no property claims are kept here for the round trip.
    ''' </summary>
    <XmlAnyAttribute()>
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
''' Describes how the tick mark for a custom label is drawn. TickMarkImage reuses TopImageType, so
''' an image here is read with the same class as a gauge's TopImage.
''' </summary>
<Serializable()>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TickMarkStyleType
    Private itemsField() As Object
    Private itemsElementNameField() As ItemsChoiceType52
    Private anyAttrField() As System.Xml.XmlAttribute

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Shape, Placement, Length, Width, GradientDensity and the other strings are told apart only
    ''' by their ItemsElementName entries; Style and TickMarkImage map to their own classes.
    ''' </summary>
    <XmlElementAttribute("DistanceFromScale", GetType(String)),
     XmlChoiceIdentifier("ItemsElementName"),
     XmlElementAttribute("GradientDensity", GetType(String)),
     XmlElementAttribute("Style", GetType(StyleType)),
     XmlAnyElement(),
     XmlElementAttribute("Width", GetType(String)),
     XmlElementAttribute("TickMarkImage", GetType(TopImageType)),
     XmlElementAttribute("Hidden", GetType(String)),
     XmlElementAttribute("Placement", GetType(String)),
     XmlElementAttribute("Length", GetType(String)),
     XmlElementAttribute("EnableGradient", GetType(String)),
     XmlElementAttribute("Shape", GetType(String))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps this out of the output; it names the element for the Items entry at each
    ''' index and must match Items in length.
    ''' </summary>
    <XmlElementAttribute("ItemsElementName"),
     XmlIgnore()>
    Public Property ItemsElementName() As ItemsChoiceType52()
        Get
            Return Me.itemsElementNameField
        End Get
        Set(value As ItemsChoiceType52())
            Me.itemsElementNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Unknown attributes on the TickMarkStyle element are collected here and written back on save.
    ''' </summary>
    <XmlAnyAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set(value As System.Xml.XmlAttribute())
            Me.anyAttrField = value
        End Set
    End Property
End Class
End Namespace
