' Maps the chart, legend, title, visibility, custom report item and report item elements of the
' 2010 report definition schema onto classes that XmlSerializer reads and writes. Most classes
' keep their child elements in one Object array, Items, in document order, so repeated or
' interleaved children survive a read and a later write. Where two element names share a CLR type,
' a parallel ItemsChoiceType array named ItemsElementName records which name each Items entry
' carries, and the two arrays must be kept in step. Unknown child elements and attributes are
' captured by XmlAnyElement and XmlAnyAttribute and written back out. The classes nest: legends
' hold column and title objects, empty points hold markers, smart labels hold no-move directions,
' and custom report items hold report item collections, which can hold custom report items again.
Namespace VDM.RDL2010

    ''' <summary>
    ''' Holds the legend settings of a single chart item: a tooltip, legend text, a hidden flag and
    ''' an action. LegendText and Hidden are both plain strings, so the choice array is what tells
    ''' them apart. The DebuggerStepThrough attribute makes the debugger step over these accessors,
    ''' so breakpoints inside them are the only way to stop in them.
    ''' </summary>
    <Serializable(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
     System.Diagnostics.DebuggerStepThrough(),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
    Public Class ChartItemInLegendType

        ''' <summary>
        ''' Backing store for Items. Because the class is marked Serializable, runtime binary
        ''' serialization copies this private field directly and bypasses the property.
        ''' </summary>
        Private itemsField() As Object

        ''' <summary>
        ''' Entry i names the element for itemsField entry i. The serializer reads and writes the
        ''' two arrays by index, so they must have the same length and order.
        ''' </summary>
        Private itemsElementNameField() As ItemsChoiceType26

        ''' <summary>
        ''' Backing store for attributes on this element that the schema mapping does not declare.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' XmlSerializer can only build this type through a public parameterless constructor.
        ''' Without one it refuses to create a serializer for the class.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' On read, each known child is stored here with the CLR type listed for its name. ToolTip
        ''' becomes a StringLocIDType, ActionInfo becomes an ActionInfoType, and LegendText and
        ''' Hidden both become String. An undeclared child is caught by XmlAnyElement and stored as
        ''' an XmlElement. On write, the serializer walks this array in order and emits one element
        ''' per entry. For String entries, only the matching ItemsElementName entry decides between
        ''' LegendText and Hidden.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("ToolTip", GetType(StringLocIDType)),
         System.Xml.Serialization.XmlChoiceIdentifier("ItemsElementName"),
         System.Xml.Serialization.XmlAnyElement(),
         System.Xml.Serialization.XmlElement("LegendText", GetType(String)),
         System.Xml.Serialization.XmlElement("Hidden", GetType(String)),
         System.Xml.Serialization.XmlElement("ActionInfo", GetType(ActionInfoType))>
        Public Property Items() As Object()
            Get
                ' Returns the stored array reference itself, so a caller that changes an entry
                ' changes this object's content.
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps the name array from appearing as its own element. The serializer fills
        ''' it from the element names it reads. Anyone who adds to or removes from Items must make
        ''' the same change here at the same index.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("ItemsElementName"),
         System.Xml.Serialization.XmlIgnore()>
        Public Property ItemsElementName() As ItemsChoiceType26()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(value As ItemsChoiceType26())
                Me.itemsElementNameField = value
            End Set
        End Property

        ''' <summary>
        ''' Unknown attributes on the element are collected here on read and written back unchanged,
        ''' so a read-then-write round trip does not drop them.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttribute()>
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
    ''' Holds a chart marker's size, type and style. Size and Type are both strings. For example, an
    ''' Items entry "5pt" whose ItemsElementName entry is the Size member is written as a Size
    ''' element, but the same string paired with the Type member is written as a Type element.
    ''' </summary>
    <Serializable(),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
     System.Diagnostics.DebuggerStepThrough(),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition"),
     System.ComponentModel.DesignerCategoryAttribute("code")>
    Public Class ChartMarkerType

        Private itemsField() As Object

        Private itemsElementNameField() As ItemsChoiceType25

        Private anyAttrField() As System.Xml.XmlAttribute

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Size and Type map to String, and Style maps to StyleType. A StyleType entry still needs
        ''' a matching name entry, because every item takes its element name from the parallel array
        ''' once a choice identifier is declared.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyElement(),
         System.Xml.Serialization.XmlElement("Size", GetType(String)),
         System.Xml.Serialization.XmlChoiceIdentifier("ItemsElementName"),
         System.Xml.Serialization.XmlElement("Type", GetType(String)),
         System.Xml.Serialization.XmlElement("Style", GetType(StyleType))>
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Must stay index-aligned with Items. A length mismatch leaves some items without a name
        ''' for the serializer to use.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("ItemsElementName"),
         System.Xml.Serialization.XmlIgnore()>
        Public Property ItemsElementName() As ItemsChoiceType25()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(value As ItemsChoiceType25())
                Me.itemsElementNameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAnyAttribute()>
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
    ''' Holds how a chart draws points that have no value. There is no choice array here: each
    ''' declared element maps to a distinct CLR type, so an entry's runtime type alone selects its
    ''' element name. AxisLabel is the only String element, and ToolTip the only StringLocIDType
    ''' one.
    ''' </summary>
    <Serializable(),
     System.Diagnostics.DebuggerStepThrough(),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition"),
     System.ComponentModel.DesignerCategoryAttribute("code")>
    Public Class ChartEmptyPointsType

        Private itemsField() As Object

        Private anyAttrField() As System.Xml.XmlAttribute

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The ChartMarker entry nests a ChartMarkerType object, so marker settings for empty
        ''' points are read through that class's own Items and choice arrays. Adding a second
        ''' String-typed element here would make the type-to-name lookup ambiguous unless a choice
        ''' identifier were added.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("ActionInfo", GetType(ActionInfoType)),
         System.Xml.Serialization.XmlAnyElement(),
         System.Xml.Serialization.XmlElement("ToolTip", GetType(StringLocIDType)),
         System.Xml.Serialization.XmlElement("CustomProperties", GetType(CustomPropertiesType)),
         System.Xml.Serialization.XmlElement("ChartMarker", GetType(ChartMarkerType)),
         System.Xml.Serialization.XmlElement("ChartDataLabel", GetType(ChartDataLabelType)),
         System.Xml.Serialization.XmlElement("Style", GetType(StyleType)),
         System.Xml.Serialization.XmlElement("AxisLabel", GetType(String))>
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Same role as the other AnyAttr properties: it keeps undeclared attributes for the round
        ''' trip.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttribute()>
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
    ''' Holds the smart label rules for a chart series: overlap, moving distances, callout line look
    ''' and forbidden move directions. Fourteen of its fifteen declared elements are strings, so
    ''' nearly every entry depends on ItemsElementName for its name.
    ''' </summary>
    <Serializable(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition"),
     System.Diagnostics.DebuggerStepThrough(),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
    Public Class ChartSmartLabelType

        Private itemsField() As Object

        Private itemsElementNameField() As ItemsChoiceType29

        Private anyAttrField() As System.Xml.XmlAttribute

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Only ChartNoMoveDirections has its own class type, ChartNoMoveDirectionsType. Every
        ''' other declared element is a String whose meaning comes from the choice entry at the same
        ''' index. Values such as distances or colors stay raw text and are not parsed or
        ''' range-checked by this class.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("ShowOverlapped", GetType(String)),
         System.Xml.Serialization.XmlElement("MinMovingDistance", GetType(String)),
         System.Xml.Serialization.XmlElement("CalloutLineStyle", GetType(String)),
         System.Xml.Serialization.XmlChoiceIdentifier("ItemsElementName"),
         System.Xml.Serialization.XmlElement("MaxMovingDistance", GetType(String)),
         System.Xml.Serialization.XmlElement("CalloutLineAnchor", GetType(String)),
         System.Xml.Serialization.XmlElement("CalloutLineColor", GetType(String)),
         System.Xml.Serialization.XmlElement("CalloutBackColor", GetType(String)),
         System.Xml.Serialization.XmlAnyElement(),
         System.Xml.Serialization.XmlElement("AllowOutSidePlotArea", GetType(String)),
         System.Xml.Serialization.XmlElement("CalloutLineWidth", GetType(String)),
         System.Xml.Serialization.XmlElement("Disabled", GetType(String)),
         System.Xml.Serialization.XmlElement("MarkerOverlapping", GetType(String)),
         System.Xml.Serialization.XmlElement("ChartNoMoveDirections", GetType(ChartNoMoveDirectionsType)),
         System.Xml.Serialization.XmlElement("CalloutStyle", GetType(String))>
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Index i names Items entry i. For example, Items = {"True", "Red"} with names {Disabled,
        ''' CalloutLineColor} writes a Disabled element followed by a CalloutLineColor element, in
        ''' that order.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore(),
         System.Xml.Serialization.XmlElement("ItemsElementName")>
        Public Property ItemsElementName() As ItemsChoiceType29()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(value As ItemsChoiceType29())
                Me.itemsElementNameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAnyAttribute()>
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
    ''' Lists the eight directions a smart label may not move in, each as a string flag. All eight
    ''' map to String, so without the choice array the serializer could not tell, for example,
    ''' UpLeft from DownRight.
    ''' </summary>
    <Serializable(),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
     System.Diagnostics.DebuggerStepThrough(),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition"),
     System.ComponentModel.DesignerCategoryAttribute("code")>
    Public Class ChartNoMoveDirectionsType

        Private itemsField() As Object

        Private itemsElementNameField() As ItemsChoiceType28

        Private anyAttrField() As System.Xml.XmlAttribute

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Entries keep document order. Duplicates are stored as separate entries and are not
        ''' merged or rejected by this class.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("DownLeft", GetType(String)),
         System.Xml.Serialization.XmlElement("DownRight", GetType(String)),
         System.Xml.Serialization.XmlElement("Down", GetType(String)),
         System.Xml.Serialization.XmlElement("Right", GetType(String)),
         System.Xml.Serialization.XmlAnyElement(),
         System.Xml.Serialization.XmlElement("Left", GetType(String)),
         System.Xml.Serialization.XmlChoiceIdentifier("ItemsElementName"),
         System.Xml.Serialization.XmlElement("Up", GetType(String)),
         System.Xml.Serialization.XmlElement("UpLeft", GetType(String)),
         System.Xml.Serialization.XmlElement("UpRight", GetType(String))>
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Kept in step with Items by index, like every ItemsElementName array in these classes.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore(),
         System.Xml.Serialization.XmlElement("ItemsElementName")>
        Public Property ItemsElementName() As ItemsChoiceType28()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(value As ItemsChoiceType28())
                Me.itemsElementNameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAnyAttribute()>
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
    ''' Wraps the list of chart series. With XmlElement on an array, each entry becomes a repeated
    ''' ChartSeries sibling element with no extra wrapper. A Nothing array writes no ChartSeries
    ''' elements.
    ''' </summary>
    <Serializable(),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition"),
     System.Diagnostics.DebuggerStepThrough(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440")>
    Public Class ChartSeriesCollectionType

        Private chartSeriesField() As ChartSeriesType

        Private anyAttrField() As System.Xml.XmlAttribute

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Entries are read and written in document order. The array reference is shared with
        ''' callers, not copied.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("ChartSeries")>
        Public Property ChartSeries() As ChartSeriesType()
            Get
                Return Me.chartSeriesField
            End Get
            Set(value As ChartSeriesType())
                Me.chartSeriesField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAnyAttribute()>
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
    ''' Holds one legend's layout, docking, separators, interlacing, font sizing, title and columns,
    ''' plus a Name attribute. Most settings are strings told apart only by the choice array. The
    ''' nested ChartLegendTitle and ChartLegendColumns entries carry their own content.
    ''' </summary>
    <Serializable(),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Diagnostics.DebuggerStepThrough(),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
    Public Class ChartLegendType

        Private itemsField() As Object

        Private itemsElementNameField() As ItemsChoiceType42

        Private nameField As String

        Private anyAttrField() As System.Xml.XmlAttribute

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' ChartLegendColumns, ChartElementPosition, ChartLegendTitle and Style entries hold typed
        ''' objects. The twenty other declared names are strings, so moving or deleting one Items
        ''' entry without doing the same in ItemsElementName shifts every later string onto the
        ''' wrong element.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("DockToChartArea", GetType(String)),
         System.Xml.Serialization.XmlElement("DockOutsideChartArea", GetType(String)),
         System.Xml.Serialization.XmlElement("EquallySpacedItems", GetType(String)),
         System.Xml.Serialization.XmlAnyElement(),
         System.Xml.Serialization.XmlElement("HeaderSeparator", GetType(String)),
         System.Xml.Serialization.XmlElement("ChartLegendColumns", GetType(ChartLegendColumnsType)),
         System.Xml.Serialization.XmlElement("ChartElementPosition", GetType(ChartElementPositionType)),
         System.Xml.Serialization.XmlElement("AutoFitTextDisabled", GetType(String)),
         System.Xml.Serialization.XmlElement("ChartLegendTitle", GetType(ChartLegendTitleType)),
         System.Xml.Serialization.XmlElement("ColumnSpacing", GetType(String)),
         System.Xml.Serialization.XmlElement("ColumnSeparatorColor", GetType(String)),
         System.Xml.Serialization.XmlElement("ColumnSeparator", GetType(String)),
         System.Xml.Serialization.XmlElement("HeaderSeparatorColor", GetType(String)),
         System.Xml.Serialization.XmlElement("Style", GetType(StyleType)),
         System.Xml.Serialization.XmlElement("Reversed", GetType(String)),
         System.Xml.Serialization.XmlChoiceIdentifier("ItemsElementName"),
         System.Xml.Serialization.XmlElement("InterlacedRows", GetType(String)),
         System.Xml.Serialization.XmlElement("MaxAutoSize", GetType(String)),
         System.Xml.Serialization.XmlElement("Layout", GetType(String)),
         System.Xml.Serialization.XmlElement("Position", GetType(String)),
         System.Xml.Serialization.XmlElement("MinFontSize", GetType(String)),
         System.Xml.Serialization.XmlElement("InterlacedRowsColor", GetType(String)),
         System.Xml.Serialization.XmlElement("Hidden", GetType(String)),
         System.Xml.Serialization.XmlElement("TextWrapThreshold", GetType(String))>
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' One name per Items entry, in the same order.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("ItemsElementName"),
         System.Xml.Serialization.XmlIgnore()>
        Public Property ItemsElementName() As ItemsChoiceType42()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(value As ItemsChoiceType42())
                Me.itemsElementNameField = value
            End Set
        End Property

        ''' <summary>
        ''' Written as an attribute, not a child element. The normalizedString data type declares
        ''' that the text is meant to have no tab, carriage return or line feed characters.
        ''' </summary>
        <System.Xml.Serialization.XmlAttribute(DataType:="normalizedString")>
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(value As String)
                Me.nameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAnyAttribute()>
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
    ''' Wraps a chart's legends as repeated ChartLegend elements. Each entry is a full
    ''' ChartLegendType with its own Name attribute.
    ''' </summary>
    <Serializable(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition"),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
     System.Diagnostics.DebuggerStepThrough()>
    Public Class ChartLegendsType

        Private chartLegendField() As ChartLegendType

        Private anyAttrField() As System.Xml.XmlAttribute

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Keeps legends in document order. An empty or Nothing array produces no ChartLegend
        ''' children.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("ChartLegend")>
        Public Property ChartLegend() As ChartLegendType()
            Get
                Return Me.chartLegendField
            End Get
            Set(value As ChartLegendType())
                Me.chartLegendField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAnyAttribute()>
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
    ''' Wraps a legend's custom columns as repeated ChartLegendColumn elements. It is reached
    ''' through the ChartLegendColumns entry of ChartLegendType.Items.
    ''' </summary>
    <Serializable(),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition"),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
     System.Diagnostics.DebuggerStepThrough(),
     System.ComponentModel.DesignerCategoryAttribute("code")>
    Public Class ChartLegendColumnsType

        Private chartLegendColumnField() As ChartLegendColumnType

        Private anyAttrField() As System.Xml.XmlAttribute

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Order is preserved, so the column order read from a document is the order written back.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("ChartLegendColumn")>
        Public Property ChartLegendColumn() As ChartLegendColumnType()
            Get
                Return Me.chartLegendColumnField
            End Get
            Set(value As ChartLegendColumnType())
                Me.chartLegendColumnField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAnyAttribute()>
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
    ''' Describes one custom legend column: its kind, value text, tooltip, width limits, series
    ''' symbol size, style and action. The column kind is stored as a
    ''' ChartLegendColumnTypeColumnType value, not a string, so only values that type defines can be
    ''' read or written.
    ''' </summary>
    <Serializable(),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition"),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Diagnostics.DebuggerStepThrough()>
    Public Class ChartLegendColumnType

        Private itemsField() As Object

        Private itemsElementNameField() As ItemsChoiceType41

        Private nameField As String

        Private anyAttrField() As System.Xml.XmlAttribute

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Value, MaximumWidth, MinimumWidth, SeriesSymbolWidth and SeriesSymbolHeight are all
        ''' strings, so the choice array alone separates them. ToolTip, ColumnType, Style and
        ''' ActionInfo carry their own types, but they still need a name entry at their index.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("ToolTip", GetType(StringLocIDType)),
         System.Xml.Serialization.XmlChoiceIdentifier("ItemsElementName"),
         System.Xml.Serialization.XmlElement("Value", GetType(String)),
         System.Xml.Serialization.XmlElement("MaximumWidth", GetType(String)),
         System.Xml.Serialization.XmlElement("MinimumWidth", GetType(String)),
         System.Xml.Serialization.XmlElement("SeriesSymbolWidth", GetType(String)),
         System.Xml.Serialization.XmlElement("ColumnType", GetType(ChartLegendColumnTypeColumnType)),
         System.Xml.Serialization.XmlElement("Style", GetType(StyleType)),
         System.Xml.Serialization.XmlAnyElement(),
         System.Xml.Serialization.XmlElement("ActionInfo", GetType(ActionInfoType)),
         System.Xml.Serialization.XmlElement("SeriesSymbolHeight", GetType(String))>
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnore(),
         System.Xml.Serialization.XmlElement("ItemsElementName")>
        Public Property ItemsElementName() As ItemsChoiceType41()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(value As ItemsChoiceType41())
                Me.itemsElementNameField = value
            End Set
        End Property

        ''' <summary>
        ''' Optional name attribute for the column. It is left as Nothing when the attribute is
        ''' absent.
        ''' </summary>
        <System.Xml.Serialization.XmlAttribute(DataType:="normalizedString")>
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(value As String)
                Me.nameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAnyAttribute()>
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
    ''' Holds a legend title's caption, style and separator. It has no choice array because
    ''' TitleSeparator is its only String element and Caption its only StringLocIDType element.
    ''' </summary>
    <Serializable(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition"),
     System.Diagnostics.DebuggerStepThrough()>
    Public Class ChartLegendTitleType

        Private itemsField() As Object

        Private anyAttrField() As System.Xml.XmlAttribute

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The runtime type of each entry picks its element: String writes TitleSeparator,
        ''' StyleType writes Style and StringLocIDType writes Caption. An XmlElement entry is
        ''' written as-is through XmlAnyElement.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("TitleSeparator", GetType(String)),
         System.Xml.Serialization.XmlElement("Style", GetType(StyleType)),
         System.Xml.Serialization.XmlElement("Caption", GetType(StringLocIDType)),
         System.Xml.Serialization.XmlAnyElement()>
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAnyAttribute()>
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
    ''' Holds one chart title's caption, docking, position, orientation, style, tooltip and action,
    ''' plus a Name attribute. Caption and ToolTip share StringLocIDType, so the choice array is
    ''' needed for typed entries as well as for strings.
    ''' </summary>
    <Serializable(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Diagnostics.DebuggerStepThrough(),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
    Public Class ChartTitleType

        Private itemsField() As Object

        Private itemsElementNameField() As ItemsChoiceType43

        Private nameField As String

        Private anyAttrField() As System.Xml.XmlAttribute

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' A StringLocIDType entry becomes a Caption or a ToolTip according to the ItemsElementName
        ''' entry at the same index. Swapping the two name entries swaps which text is shown as the
        ''' title and which as the tooltip.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("DockOffset", GetType(String)),
         System.Xml.Serialization.XmlElement("DockOutsideChartArea", GetType(String)),
         System.Xml.Serialization.XmlAnyElement(),
         System.Xml.Serialization.XmlElement("Caption", GetType(StringLocIDType)),
         System.Xml.Serialization.XmlElement("ChartElementPosition", GetType(ChartElementPositionType)),
         System.Xml.Serialization.XmlElement("ActionInfo", GetType(ActionInfoType)),
         System.Xml.Serialization.XmlElement("DockToChartArea", GetType(String)),
         System.Xml.Serialization.XmlElement("Style", GetType(StyleType)),
         System.Xml.Serialization.XmlElement("Position", GetType(String)),
         System.Xml.Serialization.XmlElement("TextOrientation", GetType(String)),
         System.Xml.Serialization.XmlElement("ToolTip", GetType(StringLocIDType)),
         System.Xml.Serialization.XmlChoiceIdentifier("ItemsElementName"),
         System.Xml.Serialization.XmlElement("Hidden", GetType(String))>
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElement("ItemsElementName"),
         System.Xml.Serialization.XmlIgnore()>
        Public Property ItemsElementName() As ItemsChoiceType43()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(value As ItemsChoiceType43())
                Me.itemsElementNameField = value
            End Set
        End Property

        ''' <summary>
        ''' Attribute-valued title name, declared with the normalizedString data type. Nothing means
        ''' the attribute is not written.
        ''' </summary>
        <System.Xml.Serialization.XmlAttribute(DataType:="normalizedString")>
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(value As String)
                Me.nameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAnyAttribute()>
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
    ''' Wraps a chart's titles as repeated ChartTitle elements, in document order.
    ''' </summary>
    <Serializable(),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition"),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
     System.Diagnostics.DebuggerStepThrough(),
     System.ComponentModel.DesignerCategoryAttribute("code")>
    Public Class ChartTitlesType

        Private chartTitleField() As ChartTitleType

        Private anyAttrField() As System.Xml.XmlAttribute

        Public Sub New()
            MyBase.New()
        End Sub

        <System.Xml.Serialization.XmlElement("ChartTitle")>
        Public Property ChartTitle() As ChartTitleType()
            Get
                Return Me.chartTitleField
            End Get
            Set(value As ChartTitleType())
                Me.chartTitleField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAnyAttribute()>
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
    ''' Holds whether an item is hidden and which item toggles it. Both values are strings, so
    ''' Hidden and ToggleItem are told apart only by ItemsElementName.
    ''' </summary>
    <Serializable(),
     System.Diagnostics.DebuggerStepThrough(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
    Public Class VisibilityType

        Private itemsField() As Object

        Private itemsElementNameField() As ItemsChoiceType12

        Private anyAttrField() As System.Xml.XmlAttribute

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Hidden and ToggleItem may appear in any order, and the order read is the order written.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("ToggleItem", GetType(String)),
         System.Xml.Serialization.XmlChoiceIdentifier("ItemsElementName"),
         System.Xml.Serialization.XmlAnyElement(),
         System.Xml.Serialization.XmlElement("Hidden", GetType(String))>
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElement("ItemsElementName"),
         System.Xml.Serialization.XmlIgnore()>
        Public Property ItemsElementName() As ItemsChoiceType12()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(value As ItemsChoiceType12())
                Me.itemsElementNameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAnyAttribute()>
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
    ''' Describes a report item rendered by a custom component: position and size, z-order, style,
    ''' visibility, data output, custom data and properties, and a fallback AltReportItem.
    ''' AltReportItem holds a ReportItemsType, which can itself contain CustomReportItem elements,
    ''' so these two classes can nest each other to any depth.
    ''' </summary>
    <Serializable(),
     System.Diagnostics.DebuggerStepThrough(),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
    Public Class CustomReportItemType

        Private itemsField() As Object

        Private itemsElementNameField() As ItemsChoiceType77

        Private nameField As String

        Private anyAttrField() As System.Xml.XmlAttribute

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Left, Top, Width and Height are strings declared with the normalizedString data type.
        ''' ZIndex is read as a UInteger, so a negative or non-numeric ZIndex in the document fails
        ''' to deserialize. DocumentMapLabel and ToolTip share StringLocIDType, and RepeatWith,
        ''' Type, Bookmark and DataElementName share String, so the choice array decides each of
        ''' those names.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("Left", GetType(String), DataType:="normalizedString"),
         System.Xml.Serialization.XmlElement("RepeatWith", GetType(String)),
         System.Xml.Serialization.XmlElement("Style", GetType(StyleType)),
         System.Xml.Serialization.XmlElement("DataElementOutput", GetType(CustomReportItemTypeDataElementOutput)),
         System.Xml.Serialization.XmlElement("DocumentMapLabel", GetType(StringLocIDType)),
         System.Xml.Serialization.XmlElement("Height", GetType(String), DataType:="normalizedString"),
         System.Xml.Serialization.XmlElement("ToolTip", GetType(StringLocIDType)),
         System.Xml.Serialization.XmlElement("Width", GetType(String), DataType:="normalizedString"),
         System.Xml.Serialization.XmlElement("ZIndex", GetType(UInteger)),
         System.Xml.Serialization.XmlChoiceIdentifier("ItemsElementName"),
         System.Xml.Serialization.XmlElement("Top", GetType(String), DataType:="normalizedString"),
         System.Xml.Serialization.XmlElement("Type", GetType(String)),
         System.Xml.Serialization.XmlElement("Visibility", GetType(VisibilityType)),
         System.Xml.Serialization.XmlElement("AltReportItem", GetType(ReportItemsType)),
         System.Xml.Serialization.XmlElement("ActionInfo", GetType(ActionInfoType)),
         System.Xml.Serialization.XmlElement("CustomData", GetType(CustomDataType)),
         System.Xml.Serialization.XmlElement("CustomProperties", GetType(CustomPropertiesType)),
         System.Xml.Serialization.XmlElement("Bookmark", GetType(String)),
         System.Xml.Serialization.XmlAnyElement(),
         System.Xml.Serialization.XmlElement("DataElementName", GetType(String))>
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElement("ItemsElementName"),
         System.Xml.Serialization.XmlIgnore()>
        Public Property ItemsElementName() As ItemsChoiceType77()
            Get
                Return Me.itemsElementNameField
            End Get
            Set(value As ItemsChoiceType77())
                Me.itemsElementNameField = value
            End Set
        End Property

        ''' <summary>
        ''' Attribute-valued item name. It is stored as-is, and this class does not check it for
        ''' uniqueness.
        ''' </summary>
        <System.Xml.Serialization.XmlAttribute(DataType:="normalizedString")>
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(value As String)
                Me.nameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAnyAttribute()>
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
    ''' Holds the report items inside a container as one mixed, ordered list: text boxes, maps,
    ''' tables, rectangles, subreports, custom items, charts, lines, images and gauge panels. There
    ''' is no choice array because each element maps to a different CLR type.
    ''' </summary>
    <Serializable(),
     System.Diagnostics.DebuggerStepThrough(),
     System.Xml.Serialization.XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition"),
     System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
     System.ComponentModel.DesignerCategoryAttribute("code")>
    Public Class ReportItemsType

        Private itemsField() As Object

        Private anyAttrField() As System.Xml.XmlAttribute

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The runtime type of each entry alone picks its element name. For example, a TextboxType
        ''' entry is written as Textbox and a CustomReportItemType entry as CustomReportItem. Two
        ''' element names sharing one type here would need a choice identifier.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("Textbox", GetType(TextboxType)),
         System.Xml.Serialization.XmlElement("Map", GetType(MapType)),
         System.Xml.Serialization.XmlElement("Tablix", GetType(TablixType)),
         System.Xml.Serialization.XmlElement("Rectangle", GetType(RectangleType)),
         System.Xml.Serialization.XmlElement("Subreport", GetType(SubreportType)),
         System.Xml.Serialization.XmlElement("CustomReportItem", GetType(CustomReportItemType)),
         System.Xml.Serialization.XmlElement("Chart", GetType(Global.RDL2010.ChartType)),
         System.Xml.Serialization.XmlAnyElement(),
         System.Xml.Serialization.XmlElement("Line", GetType(PELLANIA.RDL2010.LineType)),
         System.Xml.Serialization.XmlElement("Image", GetType(ImageType)),
         System.Xml.Serialization.XmlElement("GaugePanel", GetType(PELLANIA.RDL2010.GaugePanelType))>
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set(value As Object())
                Me.itemsField = value
            End Set
        End Property

        ''' <summary>
        ''' Keeps attributes on the report items element that this class does not declare, so they
        ''' are written back unchanged.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttribute()>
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
