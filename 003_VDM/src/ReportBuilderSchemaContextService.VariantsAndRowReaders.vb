' Expands request words into matching identifier spellings, collects identifier words from a
' connection profile's most relevant example reports and successful queries, and reads loosely
' named metadata columns from DataRow objects as strings, booleans or integers. All string row
' readers go through ReadRowValue, which tries exact column names before a punctuation-insensitive
' match. The ForTest functions call private builders with fixed fixtures and arguments. The nested
' classes carry catalog results, per-table ranking scores and a selection trace.
Option Compare Text

Imports System.Data.Common
Imports System.Text.Json
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    ''' <summary>
    ''' The result holds the normalized token, any vocabulary entries stored under that normalized
    ''' key, and a fixed synonym group. For example, "Nbr" normalizes to "nbr" and yields number,
    ''' numbers, num, nbr and no.
    ''' </summary>
    Private Shared Function GetSemanticVariants(token As String, Optional vocabulary As Dictionary(Of String, HashSet(Of String)) = Nothing) As HashSet(Of String)
        Dim normalizedToken = NormalizeIdentifier(token)
        Dim variants As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' A token made only of punctuation, such as "--", normalizes to empty, so an empty set is
        ' returned and no vocabulary lookup is made.
        If String.IsNullOrWhiteSpace(normalizedToken) Then
            Return variants
        End If

        variants.Add(normalizedToken)

        Dim profileVariants As HashSet(Of String) = Nothing
        ' Vocabulary entries are added exactly as stored. Unlike the fixed groups, they do not
        ' pass through NormalizeIdentifier.
        If vocabulary IsNot Nothing AndAlso vocabulary.TryGetValue(normalizedToken, profileVariants) Then
            For Each profileVariant In profileVariants
                variants.Add(profileVariant)
            Next
        End If

        ' Only the Case labels trigger a group. Short forms that are only produced by a group,
        ' such as "no", "dt", "cd", "ph", "nm" and "id", do not trigger one. An input of "id"
        ' therefore returns just {"id"}.
        Select Case normalizedToken
            Case "number", "numbers", "num", "nbr"
                AddVariants(variants, "number", "numbers", "num", "nbr", "no")
            Case "relationship", "relationships", "rel"
                AddVariants(variants, "relationship", "relationships", "rel")
            Case "amount", "amounts", "amt"
                AddVariants(variants, "amount", "amounts", "amt")
            Case "balance", "balances", "bal"
                AddVariants(variants, "balance", "balances", "bal")
            Case "current"
                AddVariants(variants, "current", "cur")
            Case "principal", "prin"
                AddVariants(variants, "principal", "prin")
            Case "description", "desc"
                AddVariants(variants, "description", "desc")
            Case "date", "dates", "dte"
                AddVariants(variants, "date", "dates", "dte", "dt")
            Case "listed", "list"
                AddVariants(variants, "listed", "list")
            Case "status", "disposition"
                AddVariants(variants, "status", "disposition")
            Case "code", "codes"
                AddVariants(variants, "code", "codes", "cd")
            Case "first", "firstname", "fnm"
                AddVariants(variants, "first", "firstname", "fname", "fnm")
            Case "last", "lastname", "lnm"
                AddVariants(variants, "last", "lastname", "lname", "lnm")
            Case "phone", "phones", "telephone", "tel"
                AddVariants(variants, "phone", "phones", "telephone", "tel", "ph")
            Case "name", "names", "nam"
                AddVariants(variants, "name", "names", "nam", "nm")
            Case "identifier", "identifiers"
                AddVariants(variants, "identifier", "identifiers", "id")
        End Select

        Return variants
    End Function

    ''' <summary>
    ''' Each value is normalized before it is added, so the fixed groups follow the same spelling
    ''' rules as the token. A value that normalizes to empty is skipped.
    ''' </summary>
    Private Shared Sub AddVariants(variants As HashSet(Of String), ParamArray values() As String)
        For Each value In values
            Dim normalized = NormalizeIdentifier(value)
            If Not String.IsNullOrWhiteSpace(normalized) Then
                variants.Add(normalized)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Identifiers from these pieces give later matching extra evidence of names already used
    ''' successfully. A null profile yields an empty set rather than an error.
    ''' </summary>
    Private Shared Function BuildSupportIdentifiers(profile As ConnectionKnowledgeProfile, requestText As String) As HashSet(Of String)
        Dim identifiers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If profile Is Nothing Then Return identifiers

        Dim supportPieces As New List(Of String)

        If profile.ExampleReports IsNot Nothing Then
            ' The three highest-scoring examples with a SQL template are used. OrderByDescending
            ' is stable, so tied scores keep the profile's original order.
            For Each example In profile.ExampleReports.
                Where(Function(item) item Is Nothing = False AndAlso Not String.IsNullOrWhiteSpace(item.SqlTemplate)).
                OrderByDescending(Function(item) ReportBuilderKnowledgeTextScoringService.ScoreExampleCandidate(requestText, item)).
                Take(3)
                supportPieces.Add($"{example.Name} {example.Description} {example.UserRequest} {example.SqlTemplate} {example.FinishedReportDescription} {example.VisualizeDescription} {ConnectionKnowledgeStore.BuildEmbeddedExpressionsText(example.EmbeddedExpressions)}")
            Next
        End If

        If profile.SuccessfulQueries IsNot Nothing Then
            For Each successful In profile.SuccessfulQueries.
                Where(Function(item) item Is Nothing = False AndAlso Not String.IsNullOrWhiteSpace(item.Sql)).
                OrderByDescending(Function(item) ReportBuilderKnowledgeTextScoringService.ScoreSuccessfulQueryCandidate(requestText, item)).
                Take(3)
                ' Each successful query adds its description, explanation, result column names and
                ' SQL as one text piece, ranked and limited to three in the same way as the
                ' examples.
                supportPieces.Add($"{successful.Description} {successful.Explanation} {String.Join(" ", successful.ResultColumns)} {successful.Sql}")
            Next
        End If

        For Each piece In supportPieces
            ' Every regex match is normalized, so "[Loan_No]" and "loan_no" count as the same
            ' identifier.
            For Each match As Match In IdentifierTokenPattern.Matches(If(piece, ""))
                Dim identifier = NormalizeIdentifier(match.Value)
                If String.IsNullOrWhiteSpace(identifier) Then Continue For
                ' Identifiers shorter than three characters, such as "id" or "no", are dropped so
                ' that common short words do not flood the set.
                If identifier.Length < 3 Then Continue For
                identifiers.Add(identifier)
            Next
        Next

        Return identifiers
    End Function

    ''' <summary>
    ''' Keeps letters, digits and underscores and lowercases the result. For example, "Loan_No."
    ''' becomes "loan_no".
    ''' </summary>
    Private Shared Function NormalizeIdentifier(value As String) As String
        Return Regex.Replace(If(value, ""), "[^A-Za-z0-9_]+", "").Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Also strips underscores, so "LOAN_NO" and "LoanNo" both become "loanno". ReadRowValue relies
    ''' on this for its fallback column match.
    ''' </summary>
    Private Shared Function NormalizeIdentifierLoose(value As String) As String
        Return Regex.Replace(If(value, ""), "[^A-Za-z0-9]+", "").Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Exposes the private relationship-context builder for tests, passing fixed values for its
    ''' other arguments.
    ''' </summary>
    Friend Shared Function BuildSelectedTableRelationshipContextForTest(selectedTables As IEnumerable(Of ReportBuilderSchemaTableMetadata)) As String
        Return BuildSelectedTableRelationshipContext(selectedTables, Nothing, True, Nothing)
    End Function

    ''' <summary>
    ''' Builds a fixture of one table with one varchar column and asks for the evidence summary for
    ''' a single requested field, with no earlier selection decisions.
    ''' </summary>
    Friend Shared Function BuildModelDeclaredSchemaEvidenceLookupSummaryForTest(identifier As String, tableKey As String, columnName As String, Optional isPrimaryKey As Boolean = True) As String
        Dim table As New ReportBuilderSchemaTableMetadata With {
            .Key = tableKey,
            .Columns = New List(Of ReportBuilderSchemaColumnMetadata) From {
                New ReportBuilderSchemaColumnMetadata With {
                    .TableKey = tableKey,
                    .Name = columnName,
                    .NormalizedName = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(columnName),
                    .DataType = "varchar",
                    .IsPrimaryKey = isPrimaryKey
                }
            }
        }

        Return BuildModelDeclaredSchemaEvidenceLookupSummary(
            New ReportBuilderEvidenceNeeds With {.Fields = New List(Of String) From {identifier}},
            Enumerable.Empty(Of SchemaSelectionDecision)(),
            New List(Of ReportBuilderSchemaTableMetadata) From {table})
    End Function

    ''' <summary>
    ''' Mirrors the real column path: primary keys are protected first, then columns are chosen with
    ''' empty request text and no hint tokens, deduplicated, and returned by name.
    ''' </summary>
    Friend Shared Function SelectRelevantColumnNamesForTest(table As ReportBuilderSchemaTableMetadata, maxColumns As Integer) As List(Of String)
        Dim protectedColumns As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        ProtectPrimaryKeyColumns(New List(Of ReportBuilderSchemaTableMetadata) From {table}, protectedColumns, Nothing, Nothing, True)

        Dim tableProtectedColumns As HashSet(Of String) = Nothing
        ' A null table is looked up under the key "". If no entry exists, tableProtectedColumns
        ' stays Nothing.
        protectedColumns.TryGetValue(If(table Is Nothing, "", table.Key), tableProtectedColumns)

        Dim columns = DeduplicateSchemaColumns(SelectRelevantColumns(table, "", New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), False, maxColumns, True, tableProtectedColumns, Nothing))
        Return columns.Select(Function(column) column.Name).ToList()
    End Function

    ''' <summary>
    ''' Tries two passes over the candidate names in their given order and returns the first
    ''' non-null value, trimmed. A missing or null row gives "".
    ''' </summary>
    Private Shared Function ReadRowValue(row As DataRow, ParamArray columnNames As String()) As String
        If row Is Nothing OrElse columnNames Is Nothing Then Return ""

        For Each columnName In columnNames
            ' DataColumnCollection.Contains matches names without regard to case. A column that
            ' exists but holds DBNull is skipped, and the next candidate name is tried.
            If row.Table.Columns.Contains(columnName) AndAlso row(columnName) IsNot DBNull.Value Then
                Return Convert.ToString(row(columnName)).Trim()
            End If
        Next

        ' The fallback matches names without punctuation. For example, a request for "IS_NULLABLE"
        ' finds a column named "Is-Nullable". It runs only after every exact name has failed.
        For Each columnName In columnNames
            Dim column = row.Table.Columns.Cast(Of DataColumn)().
                FirstOrDefault(Function(item) String.Equals(NormalizeIdentifierLoose(item.ColumnName), NormalizeIdentifierLoose(columnName), StringComparison.OrdinalIgnoreCase))
            If column IsNot Nothing AndAlso row(column) IsNot DBNull.Value Then
                Return Convert.ToString(row(column)).Trim()
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Missing or blank values give False. "true" and "false" parse directly, any integer other
    ''' than zero is True, "Y" is True, and everything else is False. For example, "2" gives True
    ''' but "YES" gives False.
    ''' </summary>
    Private Shared Function ReadBooleanValue(row As DataRow, ParamArray columnNames As String()) As Boolean
        Dim value = ReadRowValue(row, columnNames)
        If String.IsNullOrWhiteSpace(value) Then Return False

        Dim parsedBoolean As Boolean
        If Boolean.TryParse(value, parsedBoolean) Then Return parsedBoolean

        Dim parsedInteger As Integer
        If Integer.TryParse(value, parsedInteger) Then Return parsedInteger <> 0

        Return String.Equals(value, "Y", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Unlike ReadBooleanValue, this accepts "YES" and "NO" as well as "Y" and "N". It returns
    ''' Nothing for blank or unrecognized text such as "maybe", so callers can tell unknown from
    ''' false.
    ''' </summary>
    Private Shared Function ReadNullableBooleanValue(row As DataRow, ParamArray columnNames As String()) As Boolean?
        Dim value = ReadRowValue(row, columnNames)
        If String.IsNullOrWhiteSpace(value) Then Return Nothing

        Dim parsedBoolean As Boolean
        If Boolean.TryParse(value, parsedBoolean) Then Return parsedBoolean

        Dim parsedInteger As Integer
        If Integer.TryParse(value, parsedInteger) Then Return parsedInteger <> 0

        If String.Equals(value, "Y", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(value, "YES", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        If String.Equals(value, "N", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(value, "NO", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Integer.TryParse rejects decimals and values out of range, so "12.0" or a very large number
    ''' gives Nothing, the same result as a missing value.
    ''' </summary>
    Private Shared Function ReadIntegerValue(row As DataRow, ParamArray columnNames As String()) As Integer?
        Dim value = ReadRowValue(row, columnNames)
        If String.IsNullOrWhiteSpace(value) Then Return Nothing

        Dim parsedInteger As Integer
        If Integer.TryParse(value, parsedInteger) Then Return parsedInteger

        Return Nothing
    End Function

    ''' <summary>
    ''' Collapses whitespace runs to single spaces and limits the result to 120 characters. A
    ''' 200-character text becomes its first 117 characters, with trailing spaces trimmed, followed
    ''' by "...", so the result never exceeds 120 characters.
    ''' </summary>
    Private Shared Function TrimMetadata(text As String) As String
        Dim normalized = Regex.Replace(If(text, ""), "\s+", " ").Trim()
        If normalized.Length <= 120 Then Return normalized
        Return normalized.Substring(0, 117).TrimEnd() & "..."
    End Function

    Private NotInheritable Class CachedCatalogEntry
        Public Property Catalog As ReportBuilderSchemaCatalog
    End Class

    Private NotInheritable Class CatalogLoadResult
        Public Property Catalog As ReportBuilderSchemaCatalog
        Public Property CacheHit As Boolean
        Public Property SharedInFlight As Boolean
    End Class

    ''' <summary>
    ''' Pairs a table with the scores and flags used to rank it. SelectionReason and RejectionReason
    ''' start as empty strings, so reading them never gives Nothing unless a caller assigns it.
    ''' </summary>
    Private NotInheritable Class RankedSchemaTable
        Public Property Table As ReportBuilderSchemaTableMetadata
        Public Property Score As Integer
        Public Property HasSubjectAnchor As Boolean
        Public Property RequestedFieldScore As Integer
        Public Property WeakOnlyScore As Integer
        Public Property SelectionPriority As Integer
        Public Property SelectionReason As String = ""
        Public Property RejectionReason As String = ""
    End Class

    Partial Private NotInheritable Class SchemaSelectionTrace
        ''' <summary>
        ''' Every list starts empty, so trace code can add items without checks. RequestedConcepts
        ''' has no initializer and is Nothing until it is assigned.
        ''' </summary>
        Public Property SelectedTables As New List(Of Object)
        Public Property RejectedTables As New List(Of Object)
        Public Property SubjectTokens As New List(Of String)
        Public Property RequestedFieldTokens As New List(Of String)
        Public Property FilterTokens As New List(Of String)
        Public Property RelationshipHints As New List(Of Object)
        Public Property TargetFieldMatches As New List(Of Object)
        Public Property SecondaryRelationshipColumns As New List(Of Object)
        Public Property RequestedConcepts As Object
        Public Property ForcedColumnMatches As New List(Of Object)
        Public Property ResolvedOutputOwners As New List(Of Object)
    End Class

End Class
