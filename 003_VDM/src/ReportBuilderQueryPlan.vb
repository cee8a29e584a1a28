''' <summary>
''' A structured description of one query, made of aliased source tables, joins between aliases,
''' projected expressions, filters, grouping column texts, orderings and an optional row limit.
''' Every list starts empty so items can be added without null checks, and PlanKind defaults to
''' "detail".
''' </summary>
Friend NotInheritable Class ReportBuilderQueryPlan
    Public Property PlanKind As String = "detail"
    Public Property ProviderKind As String = ""
    Public Property SourceTables As New List(Of ReportBuilderQueryPlanTable)
    Public Property Joins As New List(Of ReportBuilderQueryPlanJoin)
    Public Property Projections As New List(Of ReportBuilderQueryPlanProjection)
    Public Property Filters As New List(Of ReportBuilderQueryPlanFilter)
    Public Property Groupings As New List(Of String)
    Public Property Orderings As New List(Of ReportBuilderQueryPlanOrdering)
    ''' <summary>
    ''' Nullable, so "no limit set" is kept apart from a limit of zero.
    ''' </summary>
    Public Property RowLimit As Integer?
End Class

Friend NotInheritable Class ReportBuilderQueryPlanTable
    Public Property TableName As String = ""
    Public Property AliasName As String = ""
End Class

Friend NotInheritable Class ReportBuilderQueryPlanJoin
    ''' <summary>
    ''' Links FromAlias.FromColumn to ToColumn of ToTable under ToAlias, with the join keyword
    ''' stored as text.
    ''' </summary>
    Public Property JoinType As String = "INNER JOIN"
    Public Property FromAlias As String = ""
    Public Property FromColumn As String = ""
    Public Property ToTable As String = ""
    Public Property ToAlias As String = ""
    Public Property ToColumn As String = ""
End Class

Friend NotInheritable Class ReportBuilderQueryPlanProjection
    Public Property Expression As String = ""
    Public Property AliasName As String = ""
    Public Property SemanticName As String = ""
End Class

''' <summary>
''' Keeps both a whole expression and its column, operator and literal parts, and nothing here keeps
''' the two in step.
''' </summary>
Friend NotInheritable Class ReportBuilderQueryPlanFilter
    Public Property Expression As String = ""
    Public Property ColumnName As String = ""
    Public Property OperatorName As String = ""
    Public Property LiteralText As String = ""
End Class
