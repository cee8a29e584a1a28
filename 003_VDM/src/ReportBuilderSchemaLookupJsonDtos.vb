' Structured lookup payloads keep the caller's concept vocabulary separate from
' the resulting retrieval plan.

Friend NotInheritable Class SchemaLookupConceptPayload
    Public Property concept As String = ""

    Public Property terms As List(Of SchemaLookupConceptTermPayload) = New List(Of SchemaLookupConceptTermPayload)()

    Public Property summary As String = ""
End Class

''' <summary>
''' One term of a concept; its fields and defaults ("any" scope, "exact" class) match those of
''' SchemaLookupTerm.
''' </summary>
Friend NotInheritable Class SchemaLookupConceptTermPayload
    Public Property term As String = ""

    ''' <summary>
    ''' Starts as an empty list, so a term with no variants holds an empty list rather than Nothing.
    ''' </summary>
    Public Property variants As List(Of String) = New List(Of String)()

    Public Property matchScope As String = "any"

    Public Property required As Boolean

    Public Property matchClass As String = "exact"
End Class

Friend NotInheritable Class SchemaLookupRetrievalPlanPayload
    ''' <summary>
    ''' By default a plan is in "concept" mode and asks for a "mixed" result kind.
    ''' </summary>
    Public Property retrievalMode As String = "concept"

    Public Property requestedResultKind As String = "mixed"

    Public Property tableNames As List(Of String) = New List(Of String)()

    Public Property includeColumns As Boolean

    Public Property includeRelationships As Boolean

    ''' <summary>
    ''' Unlike the other mode fields, this one starts empty instead of with a named default.
    ''' </summary>
    Public Property columnSelectionMode As String = ""

    Public Property summary As String = ""
End Class
