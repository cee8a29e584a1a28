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
