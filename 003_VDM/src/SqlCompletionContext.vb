''' <summary>
''' Where the caret stands in the advanced-query SQL text, as SqlCompletionContextAnalyzer reads
''' it: the token being typed, the clause, a dotted qualifier, the tables the text names.
''' </summary>
Public Class SqlCompletionContext
    Public Property CurrentToken As String = ""
    Public Property CurrentTokenStart As Integer
    Public Property CurrentTokenLength As Integer
    Public Property Clause As SqlCompletionClause = SqlCompletionClause.Unknown
    Public Property IsAfterDot As Boolean
    Public Property QualifierParts As List(Of String) = New List(Of String)()
    Public Property ReferencedTables As List(Of SqlReferencedTable) = New List(Of SqlReferencedTable)()
    Public Property ForceAll As Boolean
    Public Property IsParameterContext As Boolean

    ''' <summary>A context with an empty token at the caret.</summary>
    Public Shared Function Empty(ByVal CaretPosition As Integer) As SqlCompletionContext
        Return New SqlCompletionContext() With {.CurrentTokenStart = CaretPosition}
    End Function
End Class

''' <summary>A table the SQL text names (FROM/JOIN/UPDATE/INTO/APPLY), with its schema and alias.</summary>
Public Class SqlReferencedTable
    Public Property SchemaName As String = ""
    Public Property TableName As String = ""
    Public Property AliasName As String = ""
    ''' <summary>The name the SQL refers to the table by: its alias, else its table name.</summary>
    Public ReadOnly Property EffectiveName As String
        Get
            Return If(String.IsNullOrWhiteSpace(AliasName), TableName, AliasName)
        End Get
    End Property
    Public ReadOnly Property NormalizedSchemaName As String
        Get
            Return SqlCompletionContextAnalyzer.NormalizeIdentifier(SchemaName)
        End Get
    End Property
    Public ReadOnly Property NormalizedTableName As String
        Get
            Return SqlCompletionContextAnalyzer.NormalizeIdentifier(TableName)
        End Get
    End Property
End Class
