''' <summary>
''' Describes one data provider's SQL dialect: identifier quoting, string concatenation, date
''' literal prefix, which row-limiting syntaxes it accepts, and support for CTEs and window
''' functions. Strings default to empty and flags to False, except NullCoalesceFunction, which
''' defaults to "COALESCE".
''' </summary>
Friend NotInheritable Class ReportBuilderProviderCapabilities
    Public Property ProviderKind As String = ""
    Public Property IdentifierQuoteStart As String = ""
    Public Property IdentifierQuoteEnd As String = ""
    Public Property StringConcatenationOperator As String = ""
    Public Property StringConcatenationFunction As String = ""
    Public Property DateLiteralPrefix As String = ""
    Public Property SupportsBooleanLiterals As Boolean
    Public Property SupportsTopSyntax As Boolean
    ''' <summary>
    ''' The Top, Limit, FetchFirst and Sample flags are independent, and nothing here prevents
    ''' several from being True at once.
    ''' </summary>
    Public Property SupportsLimitSyntax As Boolean
    Public Property SupportsFetchFirstSyntax As Boolean
    Public Property SupportsSampleSyntax As Boolean
    Public Property SupportsDynamicReadOnlyBatch As Boolean
    Public Property SupportsCommonTableExpressions As Boolean
    Public Property SupportsWindowFunctions As Boolean
    Public Property NullCoalesceFunction As String = "COALESCE"
    Public Property IsCaseSensitiveByDefault As Boolean
    Public Property RequiresSchemaQualification As Boolean
End Class
