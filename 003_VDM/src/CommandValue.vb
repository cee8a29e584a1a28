' Lets a property grid show or hide two fields of a command value. Each instance holds a returned
' field's display name, its name inside the command text, its data type, a description, and the
' character that follows the field name. Update changes the BrowsableAttribute objects attached to
' FieldName and FieldEndCharacter through reflection. It must run before the grid reads the
' properties for the change to take effect. The other properties are plain storage with no checks.
Imports System.ComponentModel
Imports System.Reflection

Public Class CommandValue
    Private m_Name As String
    Private m_FieldName As String
    ''' <summary>
    ''' Defaults to "String", so a new value reports that type until a caller assigns another.
    ''' </summary>
    Private m_DataType As String = "String"
    Private m_Description As String
    Private m_FieldEndCharacter As String

    ''' <summary>
    ''' Looks up the BrowsableAttribute of each of the two properties through the type rather than
    ''' the instance. It then writes its private "browsable" field, so the change lands on the
    ''' attribute object shared by the type's property metadata and not on this object alone.
    ''' </summary>
    Public Sub Update(ByVal Show As Boolean)
        Dim fieldNameAttribute = TypeDescriptor.GetProperties(Me.GetType())("FieldName").Attributes(GetType(BrowsableAttribute))
        ' Depends on BrowsableAttribute having a non-public instance field named "browsable". If
        ' it has none, GetField returns Nothing and the SetValue call below throws.
        Dim fieldNameBrowsableField = fieldNameAttribute.GetType().GetField("browsable", BindingFlags.NonPublic Or BindingFlags.Instance)

        Dim fieldEndCharacterAttribute = TypeDescriptor.GetProperties(Me.GetType())("FieldEndCharacter").Attributes(GetType(BrowsableAttribute))
        Dim fieldEndCharacterBrowsableField = fieldEndCharacterAttribute.GetType().GetField("browsable", BindingFlags.NonPublic Or BindingFlags.Instance)

        ' Both properties are always set to the same state, so FieldName and FieldEndCharacter are
        ' shown or hidden together.
        If Show Then
            fieldEndCharacterBrowsableField.SetValue(fieldEndCharacterAttribute, True)
            fieldNameBrowsableField.SetValue(fieldNameAttribute, True)
        Else
            fieldEndCharacterBrowsableField.SetValue(fieldEndCharacterAttribute, False)
            fieldNameBrowsableField.SetValue(fieldNameAttribute, False)
        End If

    End Sub

    <System.ComponentModel.BrowsableAttribute(True), System.ComponentModel.DescriptionAttribute("The name of the field when the command table is returned.")> Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    ''' <summary>
    ''' The explicit BrowsableAttribute(True) gives this property its own attribute for Update to
    ''' change. The attribute lookup would otherwise return the default attribute instead.
    ''' </summary>
    <System.ComponentModel.BrowsableAttribute(True), System.ComponentModel.DescriptionAttribute("The name of the field inside of the command text (this property will be looked for to add 'As Name' in the command string).")> Public Property FieldName() As String
        Get
            Return m_FieldName
        End Get
        Set(ByVal value As String)
            m_FieldName = value
        End Set
    End Property

    <System.ComponentModel.DescriptionAttribute("The datatype of the field returned."), System.ComponentModel.TypeConverter(GetType(GlobalVars.ParameterDataType))> Public Property DataType() As String
        Get
            Return m_DataType
        End Get
        Set(ByVal value As String)
            m_DataType = value
        End Set
    End Property

    <System.ComponentModel.DescriptionAttribute("The description for the selected value.")> Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal value As String)
            m_Description = value
        End Set
    End Property

    ''' <summary>
    ''' Update toggles this property together with FieldName. Its value is meant to sit directly
    ''' after FieldName in the command text.
    ''' </summary>
    <System.ComponentModel.BrowsableAttribute(True), System.ComponentModel.DescriptionAttribute("The first character after the Field Name. This is required as this is the character that will be used once the 'As Name' statement is added.")> Public Property FieldEndCharacter() As String
        Get
            Return m_FieldEndCharacter
        End Get
        Set(ByVal Value As String)
            m_FieldEndCharacter = Value
        End Set
    End Property
End Class
