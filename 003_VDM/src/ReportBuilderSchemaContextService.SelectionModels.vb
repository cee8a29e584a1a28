' Declares the nested model classes that ReportBuilderSchemaContextService uses for schema
' selection. These are a catalog of semantic tables, columns, join edges and vocabulary; the token
' sets and concepts held for a request; a plan made of SchemaSelectionDecision lists; and a trace
' and a working-state selection. The classes hold only data and have no logic, so their contents
' depend entirely on the code that fills them. Every string-keyed set and dictionary compares keys
' with StringComparer.OrdinalIgnoreCase, and most collections start out empty rather than Nothing.
Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    Partial Private NotInheritable Class SchemaSelectionTrace

        ''' <summary>
        ''' The three backing fields have no initializer, so each list is Nothing until its setter
        ''' is called. Readers must check for Nothing, unlike the auto-initialized collections in
        ''' the other classes. The element type is Object, so items must be cast when they are read.
        ''' </summary>
        Private _ResolvedFilterOwners As List(Of Object)

        Private _JoinPathsAdded As List(Of Object)

        Private _BlockedTables As List(Of Object)

        Public Property ResolvedFilterOwners As List(Of Object)
            Get
                Return _ResolvedFilterOwners
            End Get
            Set(value As List(Of Object))
                _ResolvedFilterOwners = value
            End Set
        End Property

        Public Property JoinPathsAdded As List(Of Object)
            Get
                Return _JoinPathsAdded
            End Get
            Set(value As List(Of Object))
                _JoinPathsAdded = value
            End Set
        End Property

        Public Property BlockedTables As List(Of Object)
            Get
                Return _BlockedTables
            End Get
            Set(value As List(Of Object))
                _BlockedTables = value
            End Set
        End Property

    End Class

    Private NotInheritable Class SchemaSemanticCatalog

        ''' <summary>
        ''' Keys are matched with OrdinalIgnoreCase, so "Orders" and "orders" are the same key.
        ''' Calling Add with the second one throws, while the indexer overwrites the first entry.
        ''' </summary>
        Public Property Tables As New Dictionary(Of String, SchemaSemanticTable)(StringComparer.OrdinalIgnoreCase)

        Public Property JoinEdges As New List(Of SchemaJoinEdge)

        ''' <summary>
        ''' Unlike the JoinEdges list, which accepts repeats, this set keeps one copy of each key
        ''' regardless of case. Its Add method returns False for a key already present.
        ''' </summary>
        Public Property JoinEdgeKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Each key's list has to be created by the code that fills the dictionary. Reading a key
        ''' that is absent through the indexer throws KeyNotFoundException, so TryGetValue is the
        ''' way to probe.
        ''' </summary>
        Public Property JoinEdgesByTable As New Dictionary(Of String, List(Of SchemaJoinEdge))(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Both the outer keys and the strings in each inner set ignore case.
        ''' </summary>
        Public Property Vocabulary As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

    End Class

    Private NotInheritable Class SchemaSemanticTable

        Public Property Metadata As ReportBuilderSchemaTableMetadata

        ''' <summary>
        ''' Role defaults to Unknown, so a table that has not been classified still has a defined
        ''' value.
        ''' </summary>
        Public Property Role As SchemaTableRole = SchemaTableRole.Unknown

        Public Property DomainTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Property Columns As New List(Of SchemaSemanticColumn)

    End Class

    Private NotInheritable Class SchemaSemanticColumn

        Public Property Metadata As ReportBuilderSchemaColumnMetadata

        Public Property Role As SchemaColumnRole = SchemaColumnRole.Unknown

        Public Property Tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    End Class

    Private NotInheritable Class SchemaRequestConcepts

        Public Property SubjectTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Property OutputTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Property FilterTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Property MeasureTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Property SortTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Property DirectDomainTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Property TableSubjectSignals As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' One token can map to several owner strings, and both levels compare without regard to
        ''' case.
        ''' </summary>
        Public Property OutputTokenOwners As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

        Public Property FilterTokenOwners As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

        Public Property OutputConcepts As New List(Of SchemaFieldConcept)

        Public Property FilterConcepts As New List(Of SchemaFieldConcept)

        Public Property MeasureConcepts As New List(Of SchemaFieldConcept)

        Public Property SortConcepts As New List(Of SchemaFieldConcept)

        ''' <summary>
        ''' Both flags default to False until they are set.
        ''' </summary>
        Public Property IsFilterOnlyRevision As Boolean

        Public Property IsSchemaQuestion As Boolean

    End Class

    Private NotInheritable Class SchemaFieldConcept

        ''' <summary>
        ''' The string properties default to "" rather than Nothing, so string methods can be called
        ''' on them without a null check.
        ''' </summary>
        Public Property Phrase As String = ""

        Public Property DisplayPhrase As String = ""

        Public Property Tokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Property OwnerTokens As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Property Reason As String = ""

    End Class

    Private NotInheritable Class SchemaSelectionPlan

        Public Property RequestedConcepts As SchemaRequestConcepts

        Public Property ResolvedOutputOwners As New List(Of SchemaSelectionDecision)

        Public Property ResolvedFilterOwners As New List(Of SchemaSelectionDecision)

        Public Property ForcedColumnMatches As New List(Of SchemaSelectionDecision)

        Public Property RelationshipHints As New List(Of SchemaSelectionDecision)

        Public Property SecondaryRelationshipColumns As New List(Of SchemaSelectionDecision)

        ''' <summary>
        ''' Because the dictionary is keyed case-insensitively, it holds at most one decision per
        ''' key. The list properties beside it allow duplicates.
        ''' </summary>
        Public Property SelectedTables As New Dictionary(Of String, SchemaSelectionDecision)(StringComparer.OrdinalIgnoreCase)

        Public Property JoinPathsAdded As New List(Of SchemaJoinEdge)

        Public Property BlockedTables As New List(Of SchemaSelectionDecision)

        Public Property AmbiguousOwners As New List(Of SchemaSelectionDecision)

    End Class

    Private NotInheritable Class ActiveWorkingSchemaStateSelection

        Public Property MappingKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Property TableKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' The counts start at 0, and nothing here limits their range.
        ''' </summary>
        Public Property OmittedMappingCount As Integer

        Public Property OmittedTableScopeCount As Integer

        Public Property Reason As String = ""

    End Class

    Partial Private NotInheritable Class SchemaSelectionDecision

        ''' <summary>
        ''' TableKey and ColumnName start as "", and TableRole and ColumnRole start as Unknown, so a
        ''' new decision holds defined values before it is filled.
        ''' </summary>
        Public Property TableKey As String = ""

        Public Property ColumnName As String = ""

        Public Property TableRole As SchemaTableRole = SchemaTableRole.Unknown

        Public Property ColumnRole As SchemaColumnRole = SchemaColumnRole.Unknown

        Public Property Reason As String = ""

        Public Property MatchedTokens As New List(Of String)

        ''' <summary>
        ''' Confidence is a plain Integer that starts at 0. No range is enforced here.
        ''' </summary>
        Public Property Confidence As Integer

    End Class

End Class
