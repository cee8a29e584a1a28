' Holds a snapshot of database schema metadata for one connection (tables with their columns, plus
' relationships between tables) and the shapes used to report type-validation findings, along with
' helpers that normalize identifiers and name logical types. FindTableCandidates normalizes the
' lookup text with NormalizeCompositeIdentifier and compares it to each table's stored
' NormalizedKey and NormalizedTailKey, so those stored keys must be built in the same normalized
' form for lookups to succeed. Validation issues are turned into one-line feedback text by
' ToFeedbackLine, which names types through LogicalTypeToText.
Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderSchemaCatalog

    Public Property ConnectionName As String = ""

    Public Property ProviderName As String = ""

    Public Property ProviderKind As String = ""

    Public Property SchemaFingerprint As String = ""

    Public Property LastRefreshedAtUtc As Date?

    Public Property Tables As New List(Of ReportBuilderSchemaTableMetadata)

    Public Property Relationships As New List(Of ReportBuilderSchemaRelationshipMetadata)

    Public Function FindTableCandidates(identifier As String) As List(Of ReportBuilderSchemaTableMetadata)

        ' The lookup text is normalized the same way the table keys are expected to be. For
        ' example, "[dbo].[Orders]" loses its brackets to become "dbo.Orders", is split into "dbo"
        ' and "Orders", and each part goes through NormalizeIdentifierToken before being rejoined
        ' with dots.
        Dim normalizedIdentifier = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(identifier)
        ' This early exit is needed because every table whose keys were left at the default empty
        ' string would otherwise compare equal to an empty identifier and be returned.
        If String.IsNullOrWhiteSpace(normalizedIdentifier) Then
            Return New List(Of ReportBuilderSchemaTableMetadata)
        End If

        ' Null entries are skipped, and the comparison ignores case. A table matches on either its
        ' full key or its tail key, so several tables that share a tail key can all be returned.
        Return Tables.
            Where(Function(t) t IsNot Nothing AndAlso
                 (String.Equals(t.NormalizedKey, normalizedIdentifier, StringComparison.OrdinalIgnoreCase) OrElse
                  String.Equals(t.NormalizedTailKey, normalizedIdentifier, StringComparison.OrdinalIgnoreCase))).
            ToList()
    End Function

End Class

Friend NotInheritable Class ReportBuilderSchemaTableMetadata

    Public Property Key As String = ""

    Public Property NormalizedKey As String = ""

    Public Property NormalizedTailKey As String = ""

    Public Property Aliases As New List(Of String)

    Public Property Description As String = ""

    Public Property ObjectType As String = ""

    Public Property MetadataSource As String = ""

    Public Property MetadataConfidence As Double

    Public Property Columns As New List(Of ReportBuilderSchemaColumnMetadata)

End Class

Friend NotInheritable Class ReportBuilderSchemaRelationshipMetadata

    Public Property FromTable As String = ""

    Public Property FromColumn As String = ""

    Public Property ToTable As String = ""

    Public Property ToColumn As String = ""

    Public Property RelationshipType As String = ""

    Public Property Source As String = ""

    Public Property Confidence As Double

End Class

Friend NotInheritable Class ReportBuilderSchemaColumnMetadata

    Public Property TableKey As String = ""

    Public Property TableTailKey As String = ""

    Public Property Name As String = ""

    Public Property NormalizedName As String = ""

    Public Property DataType As String = ""

    Public Property LogicalType As ReportBuilderLogicalTypeKind = ReportBuilderLogicalTypeKind.Unknown

    Public Property Description As String = ""

    Public Property IsPrimaryKey As Boolean

    Public Property IsNullable As Boolean?

    Public Property MaxLength As Integer?

    Public Property Precision As Integer?

    Public Property Scale As Integer?

    Public Property IsIndexed As Boolean?

    Public Property IsUnique As Boolean?

    Public Property IndexNames As New List(Of String)

End Class

Friend NotInheritable Class ReportBuilderTypeValidationIssue

    Public Property Severity As ReportBuilderTypeValidationSeverity = ReportBuilderTypeValidationSeverity.Error

    Public Property ProviderName As String = ""

    Public Property TableKey As String = ""

    Public Property ColumnName As String = ""

    Public Property RawType As String = ""

    Public Property LogicalType As ReportBuilderLogicalTypeKind = ReportBuilderLogicalTypeKind.Unknown

    Public Property SqlFragment As String = ""

    Public Property Hint As String = ""

    Public Property RuleCode As String = ""

    ''' <summary>
    ''' Builds sentence-like feedback. For example, TableKey "dbo.Orders", ColumnName "Total",
    ''' RawType "money", LogicalType Decimal and Hint "Compare numerically." give "dbo.Orders.Total
    ''' is money/decimal. Compare numerically".
    ''' </summary>
    Public Function ToFeedbackLine() As String

        ' Without a table key only the column name is shown. If both the table key and column name
        ' are blank, the "is type" clause is left out entirely.
        Dim target = If(String.IsNullOrWhiteSpace(TableKey), ColumnName, $"{TableKey}.{ColumnName}")
        ' The raw provider type is shown before the logical type when it is present, as in
        ' "nvarchar/string". Otherwise only the logical type name appears.
        Dim typeLabel = If(String.IsNullOrWhiteSpace(RawType),
                           ReportBuilderSchemaMetadataHelpers.LogicalTypeToText(LogicalType),
                           $"{RawType}/{ReportBuilderSchemaMetadataHelpers.LogicalTypeToText(LogicalType)}")

        Dim parts As New List(Of String)
        If Not String.IsNullOrWhiteSpace(target) Then
            parts.Add($"{target} is {typeLabel}")
        End If

        If Not String.IsNullOrWhiteSpace(Hint) Then
            parts.Add(Hint.Trim())
        End If

        If Not String.IsNullOrWhiteSpace(SqlFragment) Then
            parts.Add($"Fragment: {SqlFragment.Trim()}")
        End If

        ' The parts are joined with ". ", and then periods at either end are trimmed. This stops a
        ' hint or fragment that already ends in a period from producing a doubled full stop at the
        ' end.
        Return String.Join(". ", parts.Where(Function(item) Not String.IsNullOrWhiteSpace(item))).Trim().Trim("."c)
    End Function

End Class

''' <summary>
''' The defaults describe a local advisory check that was skipped with an "unavailable" scope, until
''' a caller fills in real values.
''' </summary>
Friend NotInheritable Class ReportBuilderTypeValidationResult

    Public Property Provenance As ReportBuilderValidationProvenance = ReportBuilderValidationProvenance.LocalAdvisory

    Public Property Outcome As ReportBuilderTypeValidationOutcome = ReportBuilderTypeValidationOutcome.Skipped

    Public Property ProviderName As String = ""

    Public Property ProviderKind As String = ""

    Public Property SchemaFingerprint As String = ""

    Public Property IssueCount As Integer

    Public Property SkippedFragmentCount As Integer

    Public Property Issues As New List(Of ReportBuilderTypeValidationIssue)

    Public Property SkippedFragments As New List(Of String)

    Public Property Summary As String = ""

    Public Property ValidationScope As String = "unavailable"

End Class

Partial Friend Module ReportBuilderSchemaMetadataHelpers

    Private ReadOnly IdentifierPartCleanup As New Regex("[^A-Za-z0-9_]+", RegexOptions.Compiled)

    Friend Function NormalizeCompositeIdentifier(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If

        ' The dot split happens after delimiters are removed, so a dot inside a bracketed name
        ' such as "[a.b]" also becomes a part separator.
        Dim parts = StripDelimitedIdentifier(value).Split("."c)
        ' Parts that come out blank, for example from "dbo..Orders" or a trailing dot, are
        ' dropped, so the result never has empty segments.
        Dim normalizedParts = parts.Select(Function(part) NormalizeIdentifierToken(part)).
            Where(Function(part) Not String.IsNullOrWhiteSpace(part)).
            ToList()

        Return String.Join(".", normalizedParts)
    End Function

    Friend Function StripDelimitedIdentifier(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If

        ' Removes SQL Server brackets, ANSI double quotes and MySQL backticks wherever they
        ' appear, not only at the ends.
        Dim cleaned = value.Trim().
            Replace("[", "").
            Replace("]", "").
            Replace("""", "").
            Replace("`", "")

        ' All whitespace is removed, including inside names, so "[Order Details]" becomes
        ' "OrderDetails".
        Return Regex.Replace(cleaned, "\s+", "")
    End Function

    Friend Function LogicalTypeToText(kind As ReportBuilderLogicalTypeKind) As String
        Select Case kind
            Case ReportBuilderLogicalTypeKind.String
                Return "string"
            Case ReportBuilderLogicalTypeKind.Integer
                Return "integer"
            Case ReportBuilderLogicalTypeKind.Decimal
                Return "decimal"
            Case ReportBuilderLogicalTypeKind.Boolean
                Return "boolean"
            Case ReportBuilderLogicalTypeKind.Date
                Return "date"
            Case ReportBuilderLogicalTypeKind.DateTime
                Return "datetime"
            Case ReportBuilderLogicalTypeKind.Time
                Return "time"
            Case ReportBuilderLogicalTypeKind.Guid
                Return "guid"
            Case ReportBuilderLogicalTypeKind.Binary
                Return "binary"
            ' Unknown and any enum value not listed above both map to "unknown".
            Case Else
                Return "unknown"
        End Select
    End Function

End Module
