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
