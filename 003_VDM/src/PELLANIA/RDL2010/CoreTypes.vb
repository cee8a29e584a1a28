' Defines the XmlSerializer object model for several report items of the report-definition schema:
' lines, rectangles, subreports, tablixes with their body, hierarchy and corner parts, and maps.
' Most item classes keep all child elements in one Object array, in document order. Where several
' element names share one CLR type, a parallel enum array tied in through XmlChoiceIdentifier
' tells the entries apart. Elements and attributes that a class does not name are kept as
' XmlElement and XmlAttribute objects, so loading and then saving a definition carries them along.
' The classes hold data only; all reading and writing is left to XmlSerializer.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.ComponentModel



Namespace PELLANIA.RDL2010

#Region "Line Type declarations"
''' <summary>
''' LineType describes a line report item. DebuggerStepThrough makes the debugger step over its
''' accessors. The XmlType namespace binds its child elements to the report-definition namespace, so
''' a child in another namespace matches none of the named slots and is caught by the any-element
''' slot instead.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class LineType

    ''' <summary>
    ''' Holds the child elements in document order. Each entry is the deserialized value of one
    ''' element: for example a String for Top, a UInteger for ZIndex, a StyleType for Style, or an
    ''' XmlElement for an element the attribute list does not name.
    ''' </summary>
    Private itemsField() As Object

    ''' <summary>
    ''' Parallel to itemsField: entry i names the element that Items(i) was read from or will be
    ''' written as. This is needed because Top, Left, Width, Height, RepeatWith, Bookmark and
    ''' DataElementName all hold Strings, so the value's type alone cannot pick the element.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType13

    Private nameField As String

    ''' <summary>
    ''' Receives every attribute on the element other than Name, so unrecognized attributes survive
    ''' a load followed by a save.
    ''' </summary>
    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' Each XmlElement attribute maps one element name to the CLR type stored for it. Their order
    ''' here does not affect the output, because serialization walks Items in array order and writes
    ''' each entry under the name in the same position of ItemsElementName. Example: Items = {"1in",
    ''' 5UI} paired with the Top and ZIndex names is written as a Top element holding 1in followed
    ''' by a ZIndex element holding 5.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("Visibility", GetType(VisibilityType))>
    <System.Xml.Serialization.XmlElementAttribute("Top", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlAnyElementAttribute()>
    <System.Xml.Serialization.XmlElementAttribute("Width", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("CustomProperties", GetType(CustomPropertiesType))>
    <System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")>
    <System.Xml.Serialization.XmlElementAttribute("ZIndex", GetType(UInteger))>
    <System.Xml.Serialization.XmlElementAttribute("RepeatWith", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("Height", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("Style", GetType(StyleType))>
    <System.Xml.Serialization.XmlElementAttribute("ToolTip", GetType(StringLocIDType))>
    <System.Xml.Serialization.XmlElementAttribute("Left", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("Bookmark", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("ActionInfo", GetType(ActionInfoType))>
    <System.Xml.Serialization.XmlElementAttribute("DataElementName", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("DocumentMapLabel", GetType(StringLocIDType))>
    <System.Xml.Serialization.XmlElementAttribute("DataElementOutput", GetType(VDM.RDL2010.LineTypeDataElementOutput))>
    Public Property Items() As Object()
        Get
            ' Returns the stored array itself, so changing an entry in the returned array changes
            ' this object directly.
            Return Me.itemsField
        End Get
        Set(value As Object())
            ' The setter leaves ItemsElementName untouched. A caller that replaces Items must also
            ' replace the name array with one that lines up index by index. Otherwise values are
            ' written under the wrong element names, or serialization fails when names run short.
            Me.itemsField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps this array out of the XML itself. It only feeds the choice identifier: the
    ''' serializer fills it while loading and reads it while saving.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("ItemsElementName")>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property ItemsElementName() As ItemsChoiceType13()
        Get
            Return Me.itemsElementNameField
        End Get
        Set(value As ItemsChoiceType13())
            Me.itemsElementNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as the Name attribute of the element. The normalizedString data type tags it with
    ''' that schema type, while the value stays a plain String. When it is Nothing, no attribute is
    ''' written.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="normalizedString")>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set(value As String)
            Me.nameField = value
        End Set
    End Property

    ''' <summary>
    ''' Catch-all for attributes. On load it is filled with each attribute the class does not
    ''' declare, which is everything except Name, and on save it is written back as it stands.
    ''' </summary>
    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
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
#Region "Rectangle Type declarations"
''' <summary>
''' RectangleType describes a rectangle container. It follows the same layout as LineType, with its
''' own choice enum, and adds slots for nested ReportItems, PageBreak, KeepTogether, LinkToChild,
''' OmitBorderOnPageBreak and PageName.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class RectangleType

    ''' <summary>
    ''' Entries in document order. A ReportItems entry carries the items placed inside the
    ''' rectangle, so the item tree nests through this array.
    ''' </summary>
    Private itemsField() As Object

    ''' <summary>
    ''' The parallel name array is required because KeepTogether and OmitBorderOnPageBreak are both
    ''' Booleans, and the position strings share the String type with Bookmark, LinkToChild,
    ''' RepeatWith, PageName and DataElementName.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType15

    Private nameField As String

    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' Example: a Boolean True paired with the KeepTogether name is written as a KeepTogether
    ''' element containing true. The same True paired with OmitBorderOnPageBreak is written as that
    ''' element instead. The name array, not the value, decides which setting the file records.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("ReportItems", GetType(VDM.RDL2010.ReportItemsType))>
    <System.Xml.Serialization.XmlElementAttribute("DataElementName", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("DocumentMapLabel", GetType(StringLocIDType))>
    <System.Xml.Serialization.XmlElementAttribute("DataElementOutput", GetType(RectangleTypeDataElementOutput))>
    <System.Xml.Serialization.XmlElementAttribute("Height", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("Left", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("KeepTogether", GetType(Boolean))>
    <System.Xml.Serialization.XmlElementAttribute("CustomProperties", GetType(CustomPropertiesType))>
    <System.Xml.Serialization.XmlElementAttribute("Bookmark", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("PageBreak", GetType(PageBreakType))>
    <System.Xml.Serialization.XmlElementAttribute("LinkToChild", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("OmitBorderOnPageBreak", GetType(Boolean))>
    <System.Xml.Serialization.XmlElementAttribute("Visibility", GetType(VisibilityType))>
    <System.Xml.Serialization.XmlElementAttribute("RepeatWith", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("PageName", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("ActionInfo", GetType(ActionInfoType))>
    <System.Xml.Serialization.XmlAnyElementAttribute()>
    <System.Xml.Serialization.XmlElementAttribute("ToolTip", GetType(StringLocIDType))>
    <System.Xml.Serialization.XmlElementAttribute("Style", GetType(StyleType))>
    <System.Xml.Serialization.XmlElementAttribute("Top", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")>
    <System.Xml.Serialization.XmlElementAttribute("Width", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("ZIndex", GetType(UInteger))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            ' As with LineType, keep ItemsElementName the same length and order as this array
            ' whenever it is replaced or entries are inserted or removed.
            Me.itemsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("ItemsElementName")>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property ItemsElementName() As ItemsChoiceType15()
        Get
            Return Me.itemsElementNameField
        End Get
        Set(value As ItemsChoiceType15())
            Me.itemsElementNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as the element's Name attribute and omitted when Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="normalizedString")>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set(value As String)
            Me.nameField = value
        End Set
    End Property

    ''' <summary>
    ''' Holds every attribute except Name and writes them back unchanged on save.
    ''' </summary>
    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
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

#Region "Subreport Types"
''' <summary>
''' SubreportType describes a subreport item. Besides the shared position, style and visibility
''' slots, its Items can carry ReportName, Parameters, MergeTransactions, NoRowsMessage,
''' KeepTogether and OmitBorderOnPageBreak.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class SubreportType

    Private itemsField() As Object

    ''' <summary>
    ''' Names run in parallel with Items. ReportName, NoRowsMessage, Bookmark, RepeatWith,
    ''' DataElementName and the four position strings share the String type, and MergeTransactions,
    ''' KeepTogether and OmitBorderOnPageBreak share Boolean, so the type alone cannot choose the
    ''' element.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType21

    Private nameField As String

    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' Unnamed child elements come back as XmlElement entries at their original position in Items.
    ''' The name array must still hold an entry at the same index so that later entries stay
    ''' aligned.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("MergeTransactions", GetType(Boolean))>
    <System.Xml.Serialization.XmlElementAttribute("Width", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("ZIndex", GetType(UInteger))>
    <System.Xml.Serialization.XmlElementAttribute("Visibility", GetType(VisibilityType))>
    <System.Xml.Serialization.XmlElementAttribute("ToolTip", GetType(StringLocIDType))>
    <System.Xml.Serialization.XmlElementAttribute("Top", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")>
    <System.Xml.Serialization.XmlElementAttribute("DataElementName", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("CustomProperties", GetType(CustomPropertiesType))>
    <System.Xml.Serialization.XmlElementAttribute("Bookmark", GetType(String))>
    <System.Xml.Serialization.XmlAnyElementAttribute()>
    <System.Xml.Serialization.XmlElementAttribute("ActionInfo", GetType(ActionInfoType))>
    <System.Xml.Serialization.XmlElementAttribute("Style", GetType(StyleType))>
    <System.Xml.Serialization.XmlElementAttribute("Left", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("DataElementOutput", GetType(SubreportTypeDataElementOutput))>
    <System.Xml.Serialization.XmlElementAttribute("DocumentMapLabel", GetType(StringLocIDType))>
    <System.Xml.Serialization.XmlElementAttribute("KeepTogether", GetType(Boolean))>
    <System.Xml.Serialization.XmlElementAttribute("Height", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("Parameters", GetType(ParametersType))>
    <System.Xml.Serialization.XmlElementAttribute("RepeatWith", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("ReportName", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("OmitBorderOnPageBreak", GetType(Boolean))>
    <System.Xml.Serialization.XmlElementAttribute("NoRowsMessage", GetType(String))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            ' Replacing this array without replacing ItemsElementName to match breaks the pairing
            ' of values and names used at save time.
            Me.itemsField = value
        End Set
    End Property

    ''' <summary>
    ''' Not written as XML; it only guides the choice between element names that share a type.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    <System.Xml.Serialization.XmlElementAttribute("ItemsElementName")>
    Public Property ItemsElementName() As ItemsChoiceType21()
        Get
            Return Me.itemsElementNameField
        End Get
        Set(value As ItemsChoiceType21())
            Me.itemsElementNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Serialized as the Name attribute of the subreport element.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="normalizedString")>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set(value As String)
            Me.nameField = value
        End Set
    End Property

    ''' <summary>
    ''' Unrecognized attributes of the subreport element, kept for round-tripping.
    ''' </summary>
    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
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

#Region "TABLIX TYPES"
''' <summary>
''' TablixType describes the tablix data region. Its Items mix layout parts (TablixBody,
''' TablixCorner, and the row and column hierarchies), data binding (DataSetName, Filters,
''' SortExpressions) and paging, header-repeat and visibility settings, all as one ordered list.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixType

    Private itemsField() As Object

    ''' <summary>
    ''' A name array is needed even for object values here, because TablixColumnHierarchy and
    ''' TablixRowHierarchy both hold a TablixHierarchyType. Many Boolean and String settings also
    ''' share types.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType82

    Private nameField As String

    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' Example: two TablixHierarchyType objects paired with the TablixColumnHierarchy and
    ''' TablixRowHierarchy names are written as those two elements. Swapping the two names swaps
    ''' rows and columns in the written definition, with no error. ZIndex and GroupsBeforeRowHeaders
    ''' are UInteger, so negative text in a loaded file cannot be parsed into them.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("DataElementOutput", GetType(TablixTypeDataElementOutput))>
    <System.Xml.Serialization.XmlElementAttribute("DataElementName", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("DocumentMapLabel", GetType(StringLocIDType))>
    <System.Xml.Serialization.XmlElementAttribute("DataSetName", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("CustomProperties", GetType(CustomPropertiesType))>
    <System.Xml.Serialization.XmlAnyElementAttribute()>
    <System.Xml.Serialization.XmlElementAttribute("Width", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("Bookmark", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("ActionInfo", GetType(ActionInfoType))>
    <System.Xml.Serialization.XmlElementAttribute("Filters", GetType(FiltersType))>
    <System.Xml.Serialization.XmlElementAttribute("Style", GetType(StyleType))>
    <System.Xml.Serialization.XmlElementAttribute("TablixBody", GetType(TablixBodyType))>
    <System.Xml.Serialization.XmlElementAttribute("TablixColumnHierarchy", GetType(TablixHierarchyType))>
    <System.Xml.Serialization.XmlElementAttribute("SortExpressions", GetType(SortExpressionsType))>
    <System.Xml.Serialization.XmlElementAttribute("RepeatColumnHeaders", GetType(Boolean))>
    <System.Xml.Serialization.XmlElementAttribute("RepeatRowHeaders", GetType(Boolean))>
    <System.Xml.Serialization.XmlElementAttribute("RepeatWith", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("Visibility", GetType(VisibilityType))>
    <System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")>
    <System.Xml.Serialization.XmlElementAttribute("ZIndex", GetType(UInteger))>
    <System.Xml.Serialization.XmlElementAttribute("Top", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("TablixCorner", GetType(TablixCornerType))>
    <System.Xml.Serialization.XmlElementAttribute("TablixRowHierarchy", GetType(TablixHierarchyType))>
    <System.Xml.Serialization.XmlElementAttribute("ToolTip", GetType(StringLocIDType))>
    <System.Xml.Serialization.XmlElementAttribute("PageName", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("LayoutDirection", GetType(TablixTypeLayoutDirection))>
    <System.Xml.Serialization.XmlElementAttribute("FixedColumnHeaders", GetType(Boolean))>
    <System.Xml.Serialization.XmlElementAttribute("NoRowsMessage", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("KeepTogether", GetType(Boolean))>
    <System.Xml.Serialization.XmlElementAttribute("FixedRowHeaders", GetType(Boolean))>
    <System.Xml.Serialization.XmlElementAttribute("GroupsBeforeRowHeaders", GetType(UInteger))>
    <System.Xml.Serialization.XmlElementAttribute("Height", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("OmitBorderOnPageBreak", GetType(Boolean))>
    <System.Xml.Serialization.XmlElementAttribute("Left", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("PageBreak", GetType(PageBreakType))>
    Public Property Items() As Object()
        Get
            ' Returns the live array. Code that walks a tablix must look up the matching
            ' ItemsElementName entry to tell, for example, RepeatRowHeaders from FixedRowHeaders,
            ' since both are Booleans.
            Return Me.itemsField
        End Get
        Set(value As Object())
            ' Any change of length or order here must be mirrored in ItemsElementName before the
            ' report is saved.
            Me.itemsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute("ItemsElementName")>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property ItemsElementName() As ItemsChoiceType82()
        Get
            ' Read together with Items: index i of this array names index i of Items.
            Return Me.itemsElementNameField
        End Get
        Set(value As ItemsChoiceType82())
            Me.itemsElementNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Serialized as the Name attribute of the tablix element.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="normalizedString")>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set(value As String)
            Me.nameField = value
        End Set
    End Property

    ''' <summary>
    ''' Attributes of the tablix element that no property declares.
    ''' </summary>
    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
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
''' TablixBodyType is the body grid of a tablix. It has no choice identifier, so each entry's type
''' alone picks its element: TablixColumnsType is written as TablixColumns, TablixRowsType as
''' TablixRows, and an XmlElement as itself.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixBodyType

    ''' <summary>
    ''' Because there is no name array, the type-to-name mapping on Items must stay one-to-one.
    ''' Adding a second element name of an existing type would need a choice identifier like the one
    ''' the item classes use.
    ''' </summary>
    Private itemsField() As Object

    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' Entries keep document order, so the columns entry and the rows entry are written back in
    ''' whatever order they were loaded or placed.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("TablixColumns", GetType(TablixColumnsType))>
    <System.Xml.Serialization.XmlElementAttribute("TablixRows", GetType(TablixRowsType))>
    <System.Xml.Serialization.XmlAnyElementAttribute()>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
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
''' TablixColumnsType lists the body columns, each as a TablixColumnType in document order. Any
''' unrecognized child sits among them as an XmlElement at its original position.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixColumnsType

    Private itemsField() As Object

    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' Code counting columns should count only TablixColumnType entries, since XmlElement entries
    ''' can be mixed in.
    ''' </summary>
    <System.Xml.Serialization.XmlAnyElementAttribute()>
    <System.Xml.Serialization.XmlElementAttribute("TablixColumn", GetType(TablixColumnType))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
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
''' TablixColumnType describes one body column. Its only named child is Width, kept as a String such
''' as 1.5in; nothing here parses the text or checks its unit.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixColumnType

    Private itemsField() As Object

    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' Example: a column holding Width 2in followed by an unknown element loads as Items = {"2in",
    ''' XmlElement}. The String entry is written back as Width and the XmlElement entry as itself.
    ''' </summary>
    <System.Xml.Serialization.XmlAnyElementAttribute()>
    <System.Xml.Serialization.XmlElementAttribute("Width", GetType(String), DataType:="normalizedString")>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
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
''' TablixRowsType lists the body rows, each as a TablixRowType, in document order.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixRowsType

    Private itemsField() As Object

    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' Rows are matched to row-hierarchy members only by position, so reordering entries here moves
    ''' row content relative to the hierarchy.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("TablixRow", GetType(TablixRowType))>
    <System.Xml.Serialization.XmlAnyElementAttribute()>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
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
''' TablixRowType describes one body row. Its Items hold the Height string and a TablixCellsType
''' with the row's cells, plus any unrecognized elements.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixRowType

    Private itemsField() As Object

    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' Height is the only String-typed child, so a String entry is always written as Height and no
    ''' name array is required.
    ''' </summary>
    <System.Xml.Serialization.XmlAnyElementAttribute()>
    <System.Xml.Serialization.XmlElementAttribute("TablixCells", GetType(TablixCellsType))>
    <System.Xml.Serialization.XmlElementAttribute("Height", GetType(String), DataType:="normalizedString")>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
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
''' TablixCellsType lists the cells of one row, each as a TablixCellType, in document order.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixCellsType

    Private itemsField() As Object

    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' Cell position inside this array is its column position in the row, so insertions must keep
    ''' the cell list in step with the column list.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("TablixCell", GetType(TablixCellType))>
    <System.Xml.Serialization.XmlAnyElementAttribute()>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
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
''' TablixCellType describes one body cell. CellContents, the DataElementOutput enum and the
''' DataElementName string each have a distinct type, so type alone selects the element.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixCellType

    Private itemsField() As Object

    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' An entry of type String is always written as DataElementName, because no other named child
    ''' of a cell is a String.
    ''' </summary>
    <System.Xml.Serialization.XmlAnyElementAttribute()>
    <System.Xml.Serialization.XmlElementAttribute("CellContents", GetType(CellContentsType))>
    <System.Xml.Serialization.XmlElementAttribute("DataElementOutput", GetType(TablixCellTypeDataElementOutput))>
    <System.Xml.Serialization.XmlElementAttribute("DataElementName", GetType(String))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set(value As System.Xml.XmlAttribute())
            Me.anyAttrField = value
        End Set
    End Property

End Class

' <summary>
'Capture child tablix members
' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixHierarchyType

    ''' <summary>
    ''' One axis of the tablix. The same class serves rows and columns; which axis it is depends on
    ''' the element name paired with it in the parent TablixType's Items.
    ''' </summary>
    Private itemsField() As Object

    Private anyAttrField() As System.Xml.XmlAttribute

    <System.Xml.Serialization.XmlElementAttribute("TablixMembers", GetType(TablixMembersType))>
    <System.Xml.Serialization.XmlAnyElementAttribute()>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    ''' <summary>
    ''' Extra attributes of the hierarchy element, preserved as loaded.
    ''' </summary>
    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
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
''' TablixMembersType holds sibling hierarchy members. Unlike most classes here, it keeps its
''' children in a typed TablixMemberType array rather than an Object array, and it has no
''' any-element slot.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixMembersType

    ''' <summary>
    ''' Sibling members in document order. Nesting comes from each member's own TablixMembers entry,
    ''' which makes a tree whose depth is limited only by the loaded file.
    ''' </summary>
    Private tablixMemberField() As TablixMemberType

    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' Since only TablixMember is named and no any-element slot exists here, other child elements
    ''' of TablixMembers are not stored in this object.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("TablixMember")>
    Public Property TablixMember() As TablixMemberType()
        Get
            Return Me.tablixMemberField
        End Get
        Set(value As TablixMemberType())
            Me.tablixMemberField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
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
''' TablixMemberType is one node of a row or column hierarchy. Its Items may hold a Group, a
''' TablixHeader, sort and visibility settings, and a nested TablixMembers whose entries are its
''' child nodes.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixMemberType

    Private itemsField() As Object

    ''' <summary>
    ''' A name array is needed because FixedData, HideIfNoRows, RepeatOnNewPage and KeepTogether are
    ''' all Booleans.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType81

    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' The tree recurses through TablixMembersType, then TablixMemberType, then TablixMembersType
    ''' again. Example: one grouped member containing two child members loads as
    ''' TablixMembers{member{Group, TablixMembers{member, member}}}. A member with no TablixMembers
    ''' entry has no children in this model.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("Visibility", GetType(VisibilityType))>
    <System.Xml.Serialization.XmlElementAttribute("TablixHeader", GetType(TablixHeaderType))>
    <System.Xml.Serialization.XmlElementAttribute("TablixMembers", GetType(TablixMembersType))>
    <System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")>
    <System.Xml.Serialization.XmlElementAttribute("FixedData", GetType(Boolean))>
    <System.Xml.Serialization.XmlAnyElementAttribute()>
    <System.Xml.Serialization.XmlElementAttribute("CustomProperties", GetType(CustomPropertiesType))>
    <System.Xml.Serialization.XmlElementAttribute("SortExpressions", GetType(SortExpressionsType))>
    <System.Xml.Serialization.XmlElementAttribute("DataElementName", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("Group", GetType(GroupType))>
    <System.Xml.Serialization.XmlElementAttribute("DataElementOutput", GetType(TablixMemberTypeDataElementOutput))>
    <System.Xml.Serialization.XmlElementAttribute("HideIfNoRows", GetType(Boolean))>
    <System.Xml.Serialization.XmlElementAttribute("RepeatOnNewPage", GetType(Boolean))>
    <System.Xml.Serialization.XmlElementAttribute("KeepTogether", GetType(Boolean))>
    <System.Xml.Serialization.XmlElementAttribute("KeepWithGroup", GetType(TablixMemberTypeKeepWithGroup))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    <System.Xml.Serialization.XmlElementAttribute("ItemsElementName")>
    Public Property ItemsElementName() As ItemsChoiceType81()
        Get
            ' Consult this alongside Items to tell the Boolean settings apart; reading a Boolean
            ' entry without its name gives no meaning.
            Return Me.itemsElementNameField
        End Get
        Set(value As ItemsChoiceType81())
            Me.itemsElementNameField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
    Public Property AnyAttr() As System.Xml.XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set(value As System.Xml.XmlAttribute())
            Me.anyAttrField = value
        End Set
    End Property

End Class

' <summary>
'Tablix Corner
' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class TablixCornerType

    ''' <summary>
    ''' The top-left corner region of the tablix. Its named child TablixCornerRows and an XmlElement
    ''' differ in type, so no name array is required.
    ''' </summary>
    Private itemsField() As Object

    Private anyAttrField() As System.Xml.XmlAttribute

    <System.Xml.Serialization.XmlAnyElementAttribute()>
    <System.Xml.Serialization.XmlElementAttribute("TablixCornerRows", GetType(TablixCornerRowsType))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(value As Object())
            Me.itemsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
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
#Region "Map Partial Class"
''' <summary>
''' MapType describes a map report item. Its Items carry layers, viewport, legends, titles, color
''' and distance scales, border skin and data regions, along with rendering settings and two count
''' limits.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
<System.Serializable()>
<System.Diagnostics.DebuggerStepThrough()>
<System.ComponentModel.DesignerCategoryAttribute("code")>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class MapType

    Private itemsField() As Object

    ''' <summary>
    ''' The names are required because AntiAliasing, ShadowIntensity, TextAntiAliasingQuality,
    ''' TileLanguage and the position strings are all Strings. MaximumSpatialElementCount,
    ''' MaximumTotalPointCount and ZIndex are all UIntegers.
    ''' </summary>
    Private itemsElementNameField() As ItemsChoiceType116

    Private nameField As String

    Private anyAttrField() As System.Xml.XmlAttribute

    ''' <summary>
    ''' Example: Items = {500UI, 20000UI} paired with the MaximumSpatialElementCount and
    ''' MaximumTotalPointCount names writes those two elements. Exchanging the names exchanges the
    ''' limits without any error, since both values are UInteger.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("DocumentMapLabel", GetType(StringLocIDType))>
    <System.Xml.Serialization.XmlElementAttribute("DataElementOutput", GetType(Object))>
    <System.Xml.Serialization.XmlElementAttribute("DataElementName", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("ZIndex", GetType(UInteger))>
    <System.Xml.Serialization.XmlElementAttribute("Top", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("Height", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("CustomProperties", GetType(CustomPropertiesType))>
    <System.Xml.Serialization.XmlAnyElementAttribute()>
    <System.Xml.Serialization.XmlElementAttribute("ActionInfo", GetType(ActionInfoType))>
    <System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")>
    <System.Xml.Serialization.XmlElementAttribute("Width", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("Bookmark", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("AntiAliasing", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("Visibility", GetType(VisibilityType))>
    <System.Xml.Serialization.XmlElementAttribute("MapDistanceScale", GetType(MapDistanceScaleType))>
    <System.Xml.Serialization.XmlElementAttribute("MapLayers", GetType(MapLayersType))>
    <System.Xml.Serialization.XmlElementAttribute("ShadowIntensity", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("MapDataRegions", GetType(MapDataRegionsType))>
    <System.Xml.Serialization.XmlElementAttribute("MapTitles", GetType(MapTitlesType))>
    <System.Xml.Serialization.XmlElementAttribute("MapBorderSkin", GetType(MapBorderSkinType))>
    <System.Xml.Serialization.XmlElementAttribute("MapColorScale", GetType(MapColorScaleType))>
    <System.Xml.Serialization.XmlElementAttribute("MaximumSpatialElementCount", GetType(UInteger))>
    <System.Xml.Serialization.XmlElementAttribute("MapViewport", GetType(MapViewportType))>
    <System.Xml.Serialization.XmlElementAttribute("MapLegends", GetType(MapLegendsType))>
    <System.Xml.Serialization.XmlElementAttribute("MaximumTotalPointCount", GetType(UInteger))>
    <System.Xml.Serialization.XmlElementAttribute("RepeatWith", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("PageName", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("PageBreak", GetType(PageBreakType))>
    <System.Xml.Serialization.XmlElementAttribute("ToolTip", GetType(StringLocIDType))>
    <System.Xml.Serialization.XmlElementAttribute("TextAntiAliasingQuality", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("TileLanguage", GetType(String))>
    <System.Xml.Serialization.XmlElementAttribute("Left", GetType(String), DataType:="normalizedString")>
    <System.Xml.Serialization.XmlElementAttribute("Style", GetType(StyleType))>
    Public Property Items() As Object()
        Get
            ' Map code must read each entry together with its ItemsElementName entry, because the
            ' value type alone leaves most settings ambiguous.
            Return Me.itemsField
        End Get
        Set(value As Object())
            ' When this array is replaced, ItemsElementName has to be replaced with a matching
            ' array before the report is serialized.
            Me.itemsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    <System.Xml.Serialization.XmlElementAttribute("ItemsElementName")>
    Public Property ItemsElementName() As ItemsChoiceType116()
        Get
            Return Me.itemsElementNameField
        End Get
        Set(value As ItemsChoiceType116())
            Me.itemsElementNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Serialized as the Name attribute of the map element and omitted when Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="normalizedString")>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set(value As String)
            Me.nameField = value
        End Set
    End Property

    ''' <summary>
    ''' Attributes of the map element that no property declares, written back as loaded.
    ''' </summary>
    <System.Xml.Serialization.XmlAnyAttributeAttribute()>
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
