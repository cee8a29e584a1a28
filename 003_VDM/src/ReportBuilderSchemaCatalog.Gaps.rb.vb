''' <summary>
''' The other names the schema code reads a table by: the last dotted part of the key is the table
''' name, the whole key the full (source) name. They stay out of the serialized catalog.
''' </summary>
Partial Friend NotInheritable Class ReportBuilderSchemaTableMetadata

    <System.Text.Json.Serialization.JsonIgnore, Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property TableKey As String
        Get
            Return Key
        End Get
    End Property

    <System.Text.Json.Serialization.JsonIgnore, Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property CompositeKey As String
        Get
            Return NormalizedKey
        End Get
    End Property

    <System.Text.Json.Serialization.JsonIgnore, Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property TableName As String
        Get
            Dim value = If(Key, "")
            Return value.Substring(value.LastIndexOf("."c) + 1)
        End Get
    End Property

    <System.Text.Json.Serialization.JsonIgnore, Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property Name As String
        Get
            Return TableName
        End Get
    End Property

    <System.Text.Json.Serialization.JsonIgnore, Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property DisplayName As String
        Get
            Return TableName
        End Get
    End Property

    <System.Text.Json.Serialization.JsonIgnore, Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property FullName As String
        Get
            Return Key
        End Get
    End Property

    <System.Text.Json.Serialization.JsonIgnore, Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property SourceName As String
        Get
            Return Key
        End Get
    End Property

End Class

''' <summary>
''' A column's key is its table key and name joined by a dot; setting it splits at the last dot.
''' </summary>
Partial Friend NotInheritable Class ReportBuilderSchemaColumnMetadata

    <System.Text.Json.Serialization.JsonIgnore, Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property ColumnName As String
        Get
            Return Name
        End Get
    End Property

    <System.Text.Json.Serialization.JsonIgnore, Newtonsoft.Json.JsonIgnore>
    Public Property Key As String
        Get
            If String.IsNullOrWhiteSpace(TableKey) Then Return Name
            Return TableKey & "." & Name
        End Get
        Set(value As String)
            value = If(value, "")
            Dim index = value.LastIndexOf("."c)
            TableKey = If(index < 0, "", value.Substring(0, index))
            Name = value.Substring(index + 1)
        End Set
    End Property

End Class
