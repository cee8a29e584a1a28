' These lookup records are an inspectable snapshot of one local catalog resolution pass.
Friend NotInheritable Class SchemaLookupTerm
    Public Property Term As String = ""
    ''' <summary>
    ''' Starts as an empty list, so variants can be added without a null check.
    ''' </summary>
    Public Property Variants As List(Of String) = New List(Of String)()
    Public Property MatchScope As String = "any"
    Public Property Required As Boolean
    Public Property MatchClass As String = "exact"
End Class

' A matched table together with the explanation and confidence of the match.
Friend NotInheritable Class SchemaLookupObjectMatch
    ''' <summary>
    ''' No default, so this stays Nothing until a table is assigned, unlike the string members,
    ''' which start empty.
    ''' </summary>
    Public Property Table As ReportBuilderSchemaTableMetadata
    Public Property Hint As String = ""
    Public Property Reason As String = ""
    Public Property Confidence As Integer
End Class

' Lookup resolution keeps both the final match and its reason and confidence.
Friend NotInheritable Class SchemaLookupResolvedMatch
    ''' <summary>
    ''' Stays Nothing until assigned, while Source defaults to local_catalog.
    ''' </summary>
    Public Property Candidate As SchemaLookupCandidate
    Public Property Reason As String = ""
    Public Property Confidence As Integer
    Public Property Source As String = "local_catalog"
    Public Property MatchType As String = ""
    Public Property MatchedTerm As String = ""
    Public Property MatchClass As String = "exact"
End Class

' Prepared text in tokenized and compact form.
Friend NotInheritable Class SchemaLookupTextProfile
    Public Property Tokens As List(Of String) = New List(Of String)()
    Public Property Compact As String = ""
    Public Property SeparatorlessCompact As String = ""
End Class

' One catalog column offered to lookup matching; strings start empty like the records above.
Friend NotInheritable Class SchemaLookupCandidate
    Public Property RowId As String = ""
    Public Property TableName As String = ""
    Public Property ColumnName As String = ""
    Public Property DataType As String = ""
    Public Property Description As String = ""
End Class
