''' <summary>
''' Describes one database provider: its kind and display name, how raw type names map to logical
''' types, and whether numeric literals may stand for booleans.
''' </summary>
Friend Interface IReportBuilderTypeProviderAdapter

    ReadOnly Property ProviderKind As String
    ReadOnly Property ProviderDisplayName As String

    Function NormalizeLogicalType(rawType As String) As ReportBuilderLogicalTypeKind
    Function AllowsBooleanNumericLiteral() As Boolean

End Interface
