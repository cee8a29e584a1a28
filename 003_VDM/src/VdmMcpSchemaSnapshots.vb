''' <summary>
''' Plain data holders for a schema snapshot: columns with a name, type, description and optional
''' nullability and key flags, and relationships that join one object's column to another's with a
''' kind, source and confidence. WithPrimaryKey returns a new column and leaves the original
''' unchanged.
''' </summary>
Friend NotInheritable Class VdmMcpColumnSnapshot
    Public Property Name As String
    Public Property DataType As String
    Public Property Description As String = ""
    Public Property IsNullable As Boolean?
    Public Property IsPrimaryKey As Boolean?

    ''' <summary>A copy of this column whose key status is the given value.</summary>
    Friend Function WithPrimaryKey(value As Boolean) As VdmMcpColumnSnapshot
        ' Every other property is copied as it is.
        Return New VdmMcpColumnSnapshot With {.Name = Name, .DataType = DataType, .Description = Description, .IsNullable = IsNullable, .IsPrimaryKey = value}
    End Function
End Class

Friend NotInheritable Class VdmMcpRelationshipSnapshot
    Public Property FromObject As String
    Public Property FromColumn As String
    Public Property ToObject As String
    Public Property ToColumn As String
    Public Property Kind As String
    Public Property Source As String
    Public Property Confidence As Double
End Class
