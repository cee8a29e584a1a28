''' <summary>
''' Describes one link from a table column to another table column, with its type, origin and a
''' numeric confidence.
''' </summary>
Public NotInheritable Class ReportBuilderEvalSchemaRelationship
   Public Property FromTable As String = ""
   Public Property FromColumn As String = ""
   Public Property ToTable As String = ""
   Public Property ToColumn As String = ""
   Public Property RelationshipType As String = ""
   Public Property Source As String = ""
   Public Property Confidence As Double
End Class
