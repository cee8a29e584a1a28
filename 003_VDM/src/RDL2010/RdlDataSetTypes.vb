' These classes map the data source and dataset sections of a report definition in the 2010/01
' report definition namespace to objects for XmlSerializer. DataSourcesType holds DataSourceType
' entries. Each of those carries a Name attribute and mixed child elements, one of which can be a
' ConnectionPropertiesType. DataSetsType holds DataSetType entries. The properties only store and
' return their fields, and the XML attributes on them decide how elements and attributes are read
' and written. Each class's AnyAttr collects attributes that match no declared property, so they
' are kept for the next serialization.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml
Imports System.Xml.Serialization

Namespace RDL2010
<Serializable(),
 System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
 DebuggerStepThrough(),
 DesignerCategoryAttribute("code"),
 XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class DataSetsType

    Private dataSetField() As DataSetType

    Private anyAttrField() As XmlAttribute

    ''' <summary>
    ''' Putting XmlElement on an array property makes each DataSet element sit directly under the
    ''' parent element, with no wrapping array element.
    ''' </summary>
    <XmlElementAttribute("DataSet")>
    Public Property DataSet() As DataSetType()
        Get
            Return Me.dataSetField
        End Get
        Set(ByVal value As DataSetType())
            Me.dataSetField = value
        End Set
    End Property

    ''' <summary>
    ''' Any attribute on this element that matches no declared property is collected here on
    ''' deserialization and written back out on serialization.
    ''' </summary>
    <XmlAnyAttribute()>
    Public Property AnyAttr() As XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set(ByVal value As XmlAttribute())
            Me.anyAttrField = value
        End Set
    End Property
End Class

<Serializable(),
 System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
 DebuggerStepThrough(),
 DesignerCategoryAttribute("code"),
 XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class ConnectionPropertiesType

    ''' <summary>
    ''' Items and the ItemsElementName array are read side by side, so the entry at index i here is
    ''' named by the entry at index i there.
    ''' </summary>
    Private itemsField() As Object

    Private itemsElementNameField() As ItemsChoiceType

    Private anyAttrField() As XmlAttribute

    ''' <summary>
    ''' ConnectString and DataProvider both map to String, so the serializer cannot tell them apart
    ''' by type alone. XmlChoiceIdentifier sends it to ItemsElementName to find each item's element
    ''' name. Anyone editing Items must keep both arrays the same length and in the same order.
    ''' </summary>
    <XmlAnyElementAttribute(), XmlElementAttribute("ConnectString", GetType(String)), XmlElementAttribute("DataProvider", GetType(String)), XmlElementAttribute("IntegratedSecurity", GetType(Boolean)), XmlElementAttribute("Prompt", GetType(StringLocIDType)), XmlChoiceIdentifierAttribute("ItemsElementName")>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(ByVal value As Object())
            Me.itemsField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps this array out of the XML itself. The serializer fills it while reading
    ''' Items and consults it while writing them.
    ''' </summary>
    <XmlElementAttribute("ItemsElementName"), XmlIgnoreAttribute()>
    Public Property ItemsElementName() As ItemsChoiceType()
        Get
            Return Me.itemsElementNameField
        End Get
        Set(ByVal value As ItemsChoiceType())
            Me.itemsElementNameField = value
        End Set
    End Property

    <XmlAnyAttribute()>
    Public Property AnyAttr() As XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set(ByVal value As XmlAttribute())
            Me.anyAttrField = value
        End Set
    End Property
End Class

<Serializable(),
 System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
 DebuggerStepThrough(),
 DesignerCategoryAttribute("code"),
 XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class DataSourceType

    Private itemsField() As Object

    Private nameField As String

    Private anyAttrField() As XmlAttribute

    ''' <summary>
    ''' Every declared element here has its own type (ConnectionPropertiesType, String and Boolean),
    ''' so the serializer picks the element name from each item's runtime type and no choice
    ''' identifier is needed. Adding a second String element would need one.
    ''' </summary>
    <XmlAnyElementAttribute(), XmlElementAttribute("ConnectionProperties", GetType(ConnectionPropertiesType)), XmlElementAttribute("DataSourceReference", GetType(String)), XmlElementAttribute("Transaction", GetType(Boolean))>
    Public Property Items() As Object()
        Get
            Return Me.itemsField
        End Get
        Set(ByVal value As Object())
            Me.itemsField = value
        End Set
    End Property

    ''' <summary>
    ''' Name is written as an attribute of the DataSource element, not as a child element.
    ''' </summary>
    <XmlAttributeAttribute()>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set(ByVal value As String)
            Me.nameField = value
        End Set
    End Property

    <XmlAnyAttribute()>
    Public Property AnyAttr() As XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set(ByVal value As XmlAttribute())
            Me.anyAttrField = value
        End Set
    End Property
End Class

<Serializable(),
 System.CodeDom.Compiler.GeneratedCode("xsd", "4.0.30319.33440"),
 DebuggerStepThrough(),
 DesignerCategoryAttribute("code"),
 XmlType([Namespace]:="http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition")>
Public Class DataSourcesType

    Private dataSourceField() As DataSourceType

    Private anyAttrField() As XmlAttribute

    ''' <summary>
    ''' Each DataSource child appears directly under the DataSources element, in array order.
    ''' </summary>
    <XmlElementAttribute("DataSource")>
    Public Property DataSource() As DataSourceType()
        Get
            Return Me.dataSourceField
        End Get
        Set(ByVal value As DataSourceType())
            Me.dataSourceField = value
        End Set
    End Property

    <XmlAnyAttribute()>
    Public Property AnyAttr() As XmlAttribute()
        Get
            Return Me.anyAttrField
        End Get
        Set(ByVal value As XmlAttribute())
            Me.anyAttrField = value
        End Set
    End Property
End Class
End Namespace
