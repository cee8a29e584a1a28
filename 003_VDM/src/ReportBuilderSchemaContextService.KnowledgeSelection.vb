' Ranks stored example reports and successful queries against a request text, and picks apart SQL
' text with regular expressions and a small character scanner. The scanner recovers table
' identifiers, table aliases, qualified column references and SELECT-list projections. FROM/JOIN
' identifiers are resolved against the schema catalog into an alias map whose keys use the same
' NormalizeIdentifierToken normalization that is applied to the owner part of each owner.column
' pair, so the two outputs can be joined. Column matching compares a set of request identifiers
' with column names and description tokens, and returns forced selection decisions with a fixed
' confidence. All members are Shared and keep no state between calls.
Imports System.Text.RegularExpressions

Partial Friend NotInheritable Class ReportBuilderSchemaContextService

    ''' <summary>
    ''' Only candidates with a positive ScoreCandidate result are kept. Results are ordered by
    ''' SourcePriority first: 100 for example reports, 80 for successful queries. So every matching
    ''' example outranks every matching query, whatever their scores, and Score only orders items
    ''' within each group.
    ''' </summary>
    Private Shared Function SelectRelevantSqlKnowledgeSources(profile As ConnectionKnowledgeProfile, requestText As String) As List(Of KnowledgeSqlSource)
        Dim results As New List(Of KnowledgeSqlSource)()
        ' A missing profile or a blank request returns an empty list, never Nothing.
        If profile Is Nothing OrElse String.IsNullOrWhiteSpace(requestText) Then
            Return results
        End If

        If profile.ExampleReports IsNot Nothing Then
            ' Examples without a SqlTemplate are skipped, because the template is the SQL this
            ' source returns.
            For Each example In profile.ExampleReports.Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.SqlTemplate))
                ' The scored text joins the example's fields with spaces, and String.Format writes
                ' null fields as empty text. The same text is built in SelectRelevantSqlExamples,
                ' so both methods rank examples by identical content.
                Dim score = ScoreCandidate(requestText, String.Format("{0} {1} {2} {3} {4} {5} {6}", example.Name, example.Description, example.UserRequest, example.SqlTemplate, example.FinishedReportDescription, example.VisualizeDescription, ConnectionKnowledgeStore.BuildEmbeddedExpressionsText(example.EmbeddedExpressions)), Nothing)
                If score > 0 Then
                    results.Add(New KnowledgeSqlSource() With {
                        .Sql = example.SqlTemplate,
                        .PatternSignature = "",
                        .Score = score,
                        .SourcePriority = 100
                    })
                End If
            Next
        End If

        If profile.SuccessfulQueries IsNot Nothing Then
            ' A query qualifies with either Sql or a PatternSignature, so a returned source may
            ' carry an empty Sql and only a signature.
            For Each query In profile.SuccessfulQueries.Where(Function(item) item IsNot Nothing AndAlso (Not String.IsNullOrWhiteSpace(item.Sql) OrElse Not String.IsNullOrWhiteSpace(item.PatternSignature)))
                Dim score = ScoreCandidate(requestText, String.Format("{0} {1} {2} {3} {4} {5}", query.UserRequest, query.Description, query.Explanation, String.Join(" ", query.ResultColumns), query.PatternSignature, query.Sql), Nothing)
                If score > 0 Then
                    results.Add(New KnowledgeSqlSource() With {
                        .Sql = query.Sql,
                        .PatternSignature = query.PatternSignature,
                        .Score = score,
                        .SourcePriority = 80
                    })
                End If
            Next
        End If

        ' Example: examples scoring 2, 9 and 4 plus queries scoring 50 and 1 come out as 9, 4, 2,
        ' 50, 1. If one more example were added, the query scoring 1 would be the one dropped by
        ' Take(5).
        Return results.OrderByDescending(Function(source) source.SourcePriority).ThenByDescending(Function(source) source.Score).Take(5).ToList()
    End Function

    Private Shared Function SelectRelevantSqlExamples(profile As ConnectionKnowledgeProfile, requestText As String) As List(Of KnowledgeExampleReport)
        ' Scores only example reports, keeps positive scores and orders them by score. Ties are
        ' broken by Name, case-insensitively, so equal scores give a stable order. At most two
        ' examples are returned. A null profile or a null ExampleReports list yields a new empty
        ' list. A blank request is not rejected here; its outcome rests on ScoreCandidate.
        Return If(profile?.ExampleReports Is Nothing, New List(Of KnowledgeExampleReport)(), profile.ExampleReports.Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.SqlTemplate)).Select(Function(item) (Example:=item, Score:=ScoreCandidate(requestText, String.Format("{0} {1} {2} {3} {4} {5} {6}", item.Name, item.Description, item.UserRequest, item.SqlTemplate, item.FinishedReportDescription, item.VisualizeDescription, ConnectionKnowledgeStore.BuildEmbeddedExpressionsText(item.EmbeddedExpressions))))).Where(Function(item) item.Score > 0).OrderByDescending(Function(item) item.Score).ThenBy(Function(item) item.Example.Name, StringComparer.OrdinalIgnoreCase).Take(2).Select(Function(item) item.Example).ToList())
    End Function

    Private Shared Function ExtractSqlSourceTableIdentifiers(sql As String) As List(Of String)
        Dim result As New List(Of String)()

        If String.IsNullOrWhiteSpace(sql) Then
            Return result
        End If

        ' Matches a FROM or JOIN keyword, case-insensitively and across lines, followed by one to
        ' three dot-separated parts. Each part may be bracketed, double-quoted, backticked or
        ' bare. Example: "FROM [dbo].[Orders] o JOIN sales.Customer c" yields "[dbo].[Orders]" and
        ' "sales.Customer". Delimiters are kept, duplicates are kept in order of appearance, and a
        ' parenthesized subquery after FROM is not captured.
        Dim tablePattern As String = "(?is)\b(?:FROM|JOIN)\s+" &
            "(?<table>(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)" &
            "(?:\s*\.\s*(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)){0,2})"

        For Each match As Match In Regex.Matches(sql, tablePattern)
            Dim tableValue As String = match.Groups("table").Value
            If Not String.IsNullOrWhiteSpace(tableValue) Then
                result.Add(tableValue.Trim())
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Reads the pipe-separated signature and takes the first segment that begins with "tables:",
    ''' at the start or right after a pipe, in any case. Its value runs to the next pipe and is
    ''' split on commas or semicolons. Example: "op:select|tables:dbo.Orders; Customers|cols:x"
    ''' gives "dbo.Orders" and "Customers". If there is no tables segment, the result is an empty
    ''' list.
    ''' </summary>
    Private Shared Function ExtractPatternSignatureTableIdentifiers(patternSignature As String) As List(Of String)
        Dim result As New List(Of String)()

        If String.IsNullOrWhiteSpace(patternSignature) Then
            Return result
        End If

        Dim tableMatch As Match = Regex.Match(patternSignature, "(?:^|\|)tables:(?<tables>[^|]+)", RegexOptions.IgnoreCase)
        If Not tableMatch.Success Then
            Return result
        End If

        For Each tableValue In tableMatch.Groups("tables").Value.Split(","c, ";"c)
            Dim normalizedValue = If(tableValue, "").Trim()
            If Not String.IsNullOrWhiteSpace(normalizedValue) Then
                result.Add(normalizedValue)
            End If
        Next

        Return result
    End Function

    Private Shared Function BuildSqlSourceAliasMap(catalog As ReportBuilderSchemaCatalog, sql As String) As Dictionary(Of String, ReportBuilderSchemaTableMetadata)
        Dim aliasMap As New Dictionary(Of String, ReportBuilderSchemaTableMetadata)(StringComparer.OrdinalIgnoreCase)

        If catalog Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then
            Return aliasMap
        End If

        ' This is the same table pattern as in ExtractSqlSourceTableIdentifiers, plus an optional
        ' alias that may follow an optional AS. The lookahead stops the word JOIN of a following
        ' join from being captured as the alias.
        Dim tableAliasPattern As String = "(?is)\b(?:FROM|JOIN)\s+" &
            "(?<table>(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)" &
            "(?:\s*\.\s*(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[A-Za-z_][A-Za-z0-9_$#]*)){0,2})" &
            "(?:\s+(?:AS\s+)?(?!JOIN\b)(?<alias>[A-Za-z_][A-Za-z0-9_$#]*))?"

        ' Each resolved table is registered under three keys: its normalized full key, its
        ' normalized tail key and its alias. Keys compare case-insensitively. A later match that
        ' yields the same key replaces the earlier table.
        For Each match As Match In Regex.Matches(sql, tableAliasPattern)
            Dim table = ResolveCatalogTable(catalog, match.Groups("table").Value)
            ' Tables the catalog cannot resolve are skipped, so their aliases never enter the map.
            If table Is Nothing Then
                Continue For
            End If

            AddSqlAliasMapEntry(aliasMap, table.NormalizedKey, table)
            AddSqlAliasMapEntry(aliasMap, table.NormalizedTailKey, table)
            AddSqlAliasMapEntry(aliasMap, match.Groups("alias").Value, table)
        Next

        Return aliasMap
    End Function

    Private Shared Sub AddSqlAliasMapEntry(map As Dictionary(Of String, ReportBuilderSchemaTableMetadata), key As String, table As ReportBuilderSchemaTableMetadata)
        If map Is Nothing OrElse table Is Nothing Then
            Return
        End If

        ' Token normalization is tried first. Composite normalization is the fallback when the
        ' token form comes out blank. An empty alias group, which occurs when no alias followed
        ' the table, normalizes to blank and is ignored.
        Dim normalizedKey As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(key)
        If String.IsNullOrWhiteSpace(normalizedKey) Then
            normalizedKey = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(key)
        End If

        If Not String.IsNullOrWhiteSpace(normalizedKey) Then
            ' Indexer assignment rather than Add, so a repeated key overwrites instead of
            ' throwing.
            map(normalizedKey) = table
        End If
    End Sub

    Private Shared Function ExtractQualifiedSqlColumnReferences(sql As String) As List(Of (String, String))
        Dim result As New List(Of (String, String))()

        If String.IsNullOrWhiteSpace(sql) Then
            Return result
        End If

        ' Finds every bare owner.column pair anywhere in the text, including in FROM, WHERE and ON
        ' clauses. Bracketed or quoted parts are not matched. Because matches do not overlap,
        ' "dbo.Orders.Id" gives only ("dbo", "Orders").
        For Each match As Match In Regex.Matches(sql, "(?is)\b(?<owner>[A-Za-z_][A-Za-z0-9_$#]*)\s*\.\s*(?<column>[A-Za-z_][A-Za-z0-9_$#]*)\b")
            ' The owner is normalized the same way as the alias map keys so that it can be looked
            ' up there. The column name is only trimmed.
            Dim ownerKey As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(match.Groups("owner").Value)
            Dim columnName As String = match.Groups("column").Value.Trim()

            If Not String.IsNullOrWhiteSpace(ownerKey) AndAlso Not String.IsNullOrWhiteSpace(columnName) Then
                result.Add((ownerKey, columnName))
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Uses only the top-level SELECT list. From each projection it takes the first owner.column
    ''' pair and the projection's alias. Example: "o.Total * 2 AS Amount" gives (normalized "o",
    ''' "Total", "Amount"). A bare "o.Total" gets an empty alias. Projections without a qualified
    ''' reference, such as "COUNT(*)", are skipped.
    ''' </summary>
    Private Shared Function ExtractSqlSelectProjectionReferences(sql As String) As List(Of (String, String, String))
        Dim result As New List(Of (String, String, String))
        Dim selectClause As String = ExtractTopLevelSelectClause(sql)

        If String.IsNullOrWhiteSpace(selectClause) Then
            Return result
        End If

        For Each projection In SplitTopLevelSqlList(selectClause)
            Dim [alias] As String = ExtractSqlProjectionAlias(projection)
            Dim match As Match = Regex.Match(projection, "(?is)\b(?<owner>[A-Za-z_][A-Za-z0-9_$#]*)\s*\.\s*(?<column>[A-Za-z_][A-Za-z0-9_$#]*)\b")
            If Not match.Success Then
                Continue For
            End If

            Dim ownerKey As String = ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(match.Groups("owner").Value)
            Dim columnName As String = match.Groups("column").Value.Trim()

            If Not String.IsNullOrWhiteSpace(ownerKey) AndAlso Not String.IsNullOrWhiteSpace(columnName) Then
                result.Add((ownerKey, columnName, [alias]))
            End If
        Next

        Return result
    End Function

    Private Shared Function ExtractTopLevelSelectClause(sql As String) As String
        Dim normalizedSql As String = (If(sql, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedSql) Then
            Return ""
        End If

        ' The first SELECT keyword anywhere in the text is the starting point. Scanning begins
        ' right after it.
        Dim selectMatch As Match = Regex.Match(normalizedSql, "(?is)\bSELECT\b")
        If Not selectMatch.Success Then
            Return ""
        End If

        Dim depth As Integer = 0
        Dim inQuotedString As Boolean = False
        Dim i As Integer = selectMatch.Index + selectMatch.Length

        While i < normalizedSql.Length
            Dim ch As Char = normalizedSql(i)

            ' Single quotes toggle string mode, so parentheses and the word FROM inside literals
            ' are ignored.
            If ch = "'"c Then
                ' Inside a string, a doubled quote is an escaped quote. Both characters are
                ' skipped so that string mode stays on.
                If inQuotedString AndAlso i + 1 < normalizedSql.Length AndAlso normalizedSql(i + 1) = "'"c Then
                    i += 2
                    Continue While
                End If

                inQuotedString = Not inQuotedString
            ElseIf Not inQuotedString Then
                ' Parenthesis depth keeps the FROM of nested subqueries or function calls from
                ' ending the clause. A ")" at depth zero is ignored, so depth never goes negative.
                If ch = "("c Then
                    depth += 1
                ElseIf ch = ")"c AndAlso depth > 0 Then
                    depth -= 1
                ElseIf depth = 0 AndAlso i + 4 <= normalizedSql.Length AndAlso String.Equals(normalizedSql.Substring(i, 4), "FROM", StringComparison.OrdinalIgnoreCase) Then
                    ' Both word-boundary checks treat underscore as a word character, so names
                    ' like FROMDATE or DATE_FROM do not end the list.
                    Dim beforeIsBoundary As Boolean = i = 0 OrElse (Not Char.IsLetterOrDigit(normalizedSql(i - 1)) AndAlso normalizedSql(i - 1) <> "_"c)
                    Dim afterIsBoundary As Boolean = i + 4 >= normalizedSql.Length OrElse (Not Char.IsLetterOrDigit(normalizedSql(i + 4)) AndAlso normalizedSql(i + 4) <> "_"c)
                    If beforeIsBoundary AndAlso afterIsBoundary Then
                        ' Example: "SELECT a, (SELECT MAX(x) FROM t) m FROM y" returns "a, (SELECT
                        ' MAX(x) FROM t) m". SQL with no top-level FROM falls through and returns
                        ' an empty string.
                        Return normalizedSql.Substring(selectMatch.Index + selectMatch.Length, i - (selectMatch.Index + selectMatch.Length)).Trim()
                    End If
                End If
            End If

            i += 1
        End While

        Return ""
    End Function

    ''' <summary>
    ''' Splits on commas that are outside parentheses and quoted strings, using the same depth and
    ''' quote tracking as ExtractTopLevelSelectClause. Example: "a, COALESCE(b, c) AS d, 'x,y'"
    ''' gives "a", "COALESCE(b, c) AS d" and "'x,y'". Empty segments, such as those from ",,", are
    ''' dropped.
    ''' </summary>
    Private Shared Function SplitTopLevelSqlList(value As String) As List(Of String)
        Dim result As New List(Of String)()

        If String.IsNullOrWhiteSpace(value) Then
            Return result
        End If

        Dim depth As Integer = 0
        Dim inQuotedString As Boolean = False
        Dim segmentStart As Integer = 0
        Dim i As Integer = 0
        While i < value.Length
            Dim ch As Char = value(i)
            If ch = "'"c Then
                If inQuotedString AndAlso i + 1 < value.Length AndAlso value(i + 1) = "'"c Then
                    i += 2
                    Continue While
                End If

                inQuotedString = Not inQuotedString
            ElseIf Not inQuotedString Then
                If ch = "("c Then
                    depth += 1
                ElseIf ch = ")"c AndAlso depth > 0 Then
                    depth -= 1
                ElseIf ch = ","c AndAlso depth = 0 Then
                    Dim segment As String = value.Substring(segmentStart, i - segmentStart).Trim()
                    If Not String.IsNullOrWhiteSpace(segment) Then
                        result.Add(segment)
                    End If
                    segmentStart = i + 1
                End If
            End If

            i += 1
        End While

        ' The text after the last top-level comma is the final item. Without this step the last
        ' projection would be lost.
        Dim tail As String = value.Substring(segmentStart).Trim()
        If Not String.IsNullOrWhiteSpace(tail) Then
            result.Add(tail)
        End If

        Return result
    End Function

    Private Shared Function ExtractSqlProjectionAlias(projection As String) As String
        Dim normalizedProjection As String = (If(projection, "")).Trim()
        If String.IsNullOrWhiteSpace(normalizedProjection) Then
            Return ""
        End If

        ' An explicit trailing "AS alias" is tried first. Example: "o.Total AS [Order Total]"
        ' gives "Order Total".
        Dim explicitAliasMatch As Match = Regex.Match(normalizedProjection, "(?is)\s+AS\s+(?<alias>\[[^\]]+\]|""[^""]+""|[A-Za-z_][A-Za-z0-9_$#]*)\s*$")
        If explicitAliasMatch.Success Then
            Return StripSqlIdentifierDelimiters(explicitAliasMatch.Groups("alias").Value)
        End If

        ' Otherwise the last whitespace-separated identifier is taken as the alias, unless it is
        ' END. That exception keeps "CASE ... END" from yielding END as an alias. Example:
        ' "o.Total amount" gives "amount".
        Dim implicitAliasMatch As Match = Regex.Match(normalizedProjection, "(?is)\s+(?!END\s*$)(?<alias>\[[^\]]+\]|""[^""]+""|[A-Za-z_][A-Za-z0-9_$#]*)\s*$")
        If implicitAliasMatch.Success Then
            Return StripSqlIdentifierDelimiters(implicitAliasMatch.Groups("alias").Value)
        End If

        Return ""
    End Function

    Private Shared Function StripSqlIdentifierDelimiters(value As String) As String
        Dim normalizedValue As String = (If(value, "")).Trim()
        ' One pair of brackets or double quotes is removed, but only when both ends match.
        ' Backticks are left as they are, and values shorter than two characters are only trimmed.
        If normalizedValue.Length >= 2 AndAlso
           ((normalizedValue.StartsWith("[", StringComparison.Ordinal) AndAlso normalizedValue.EndsWith("]", StringComparison.Ordinal)) OrElse
            (normalizedValue.StartsWith("""", StringComparison.Ordinal) AndAlso normalizedValue.EndsWith("""", StringComparison.Ordinal))) Then
            Return normalizedValue.Substring(1, normalizedValue.Length - 2).Trim()
        End If

        Return normalizedValue
    End Function

    Private Shared Function ResolveCatalogTable(catalog As ReportBuilderSchemaCatalog, identifier As String) As ReportBuilderSchemaTableMetadata
        If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse String.IsNullOrWhiteSpace(identifier) Then
            Return Nothing
        End If

        ' The catalog's own candidate lookup is tried first, and its first candidate wins.
        Dim candidates As List(Of ReportBuilderSchemaTableMetadata) = catalog.FindTableCandidates(identifier)
        If candidates.Count > 0 Then
            Return candidates(0)
        End If

        Dim normalizedComposite As String = ReportBuilderSchemaMetadataHelpers.NormalizeCompositeIdentifier(identifier)
        Dim trailingName As String = Nothing
        ' The fallback removes delimiters, splits on dots and normalizes each part. The last
        ' non-blank part becomes the trailing name used for the tail-key and Name comparisons.
        Dim tableParts As String() = (If(ReportBuilderSchemaMetadataHelpers.StripDelimitedIdentifier(identifier), "")).Split("."c)
        Dim cleanedParts As String() = tableParts.[Select](Function(part) ReportBuilderSchemaMetadataHelpers.NormalizeIdentifierToken(part)).Where(Function(part) Not String.IsNullOrWhiteSpace(part)).ToArray()
        trailingName = If(cleanedParts.Length = 0, "", cleanedParts(cleanedParts.Length - 1))

        ' The first table in catalog order matching any test is returned. The tests are:
        ' normalized composite key, normalized tail key, Name equal to the trailing name, or
        ' FullName equal to the raw identifier. If none match, the result is Nothing.
        Return catalog.Tables.FirstOrDefault(Function(table)
                                                 Return table IsNot Nothing _
                                                     AndAlso ((Not String.IsNullOrWhiteSpace(normalizedComposite) AndAlso table.NormalizedKey = normalizedComposite) _
                                                     OrElse (Not String.IsNullOrWhiteSpace(trailingName) AndAlso table.NormalizedTailKey = trailingName) _
                                                     OrElse String.Equals(table.Name, trailingName, StringComparison.OrdinalIgnoreCase) _
                                                     OrElse String.Equals(table.FullName, identifier, StringComparison.OrdinalIgnoreCase))
                                             End Function)
    End Function

    ''' <summary>
    ''' The checks run in order: the column name normalized here, then the column's stored
    ''' NormalizedName, then identifier tokens of three or more characters taken from its
    ''' description. The first hit returns a decision with confidence 100, and its reason records
    ''' whether the name or the description matched. A null argument or an empty identifier set
    ''' returns Nothing.
    ''' </summary>
    Private Shared Function ResolveExplicitColumnMatch(table As ReportBuilderSchemaTableMetadata,
                                                      column As ReportBuilderSchemaColumnMetadata,
                                                      requestIdentifiers As HashSet(Of String)) As SchemaSelectionDecision
        If table Is Nothing OrElse column Is Nothing OrElse requestIdentifiers Is Nothing OrElse requestIdentifiers.Count = 0 Then
            Return Nothing
        End If

        Dim normalizedName As String = NormalizeIdentifier(column.Name)
        If Not String.IsNullOrWhiteSpace(normalizedName) AndAlso requestIdentifiers.Contains(normalizedName) Then
            Return BuildForcedColumnDecision(table, column, normalizedName, "explicit_column_name", 100)
        End If

        If Not String.IsNullOrWhiteSpace(column.NormalizedName) AndAlso requestIdentifiers.Contains(column.NormalizedName) Then
            Return BuildForcedColumnDecision(table, column, column.NormalizedName, "explicit_column_name", 100)
        End If

        Dim descriptionMatches As IEnumerable(Of String) = IdentifierTokenPattern.Matches(If(column.Description, "")).Cast(Of Match)().[Select](Function(match) NormalizeIdentifier(match.Value)).Where(Function(value) Not String.IsNullOrWhiteSpace(value) AndAlso value.Length >= 3)
        For Each candidate In descriptionMatches
            If requestIdentifiers.Contains(candidate) Then
                Return BuildForcedColumnDecision(table, column, candidate, "explicit_column_description", 100)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The checks are the same as in ResolveExplicitColumnMatch, but a hit carries confidence 130
    ''' and a model_declared_evidence reason. This keeps these decisions distinguishable from, and
    ''' numerically above, explicit request matches.
    ''' </summary>
    Private Shared Function ResolveModelDeclaredColumnMatch(table As ReportBuilderSchemaTableMetadata,
                                                            column As ReportBuilderSchemaColumnMetadata,
                                                            requestIdentifiers As HashSet(Of String)) As SchemaSelectionDecision
        If table Is Nothing OrElse column Is Nothing OrElse requestIdentifiers Is Nothing OrElse requestIdentifiers.Count = 0 Then
            Return Nothing
        End If

        Dim normalizedName As String = NormalizeIdentifier(column.Name)
        If Not String.IsNullOrWhiteSpace(normalizedName) AndAlso requestIdentifiers.Contains(normalizedName) Then
            Return BuildForcedColumnDecision(table, column, normalizedName, "model_declared_evidence_column_name", 130)
        End If

        If Not String.IsNullOrWhiteSpace(column.NormalizedName) AndAlso requestIdentifiers.Contains(column.NormalizedName) Then
            Return BuildForcedColumnDecision(table, column, column.NormalizedName, "model_declared_evidence_column_name", 130)
        End If

        Dim descriptionMatches As IEnumerable(Of String) = IdentifierTokenPattern.Matches(If(column.Description, "")).Cast(Of Match)().[Select](Function(match) NormalizeIdentifier(match.Value)).Where(Function(value) Not String.IsNullOrWhiteSpace(value) AndAlso value.Length >= 3)
        For Each candidate In descriptionMatches
            If requestIdentifiers.Contains(candidate) Then
                Return BuildForcedColumnDecision(table, column, candidate, "model_declared_evidence_column_description", 130)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' There are no null checks; both resolvers call this only after confirming that table and
    ''' column exist. The matched token is stored both as the single MatchedTokens entry and as
    ''' SourcePhrase. Table and column roles come from the classifiers.
    ''' </summary>
    Private Shared Function BuildForcedColumnDecision(table As ReportBuilderSchemaTableMetadata,
                                                      column As ReportBuilderSchemaColumnMetadata,
                                                      matchedToken As String,
                                                      reason As String,
                                                      confidence As Integer) As SchemaSelectionDecision
        Return New SchemaSelectionDecision() With {
            .TableKey = table.Key,
            .ColumnName = column.Name,
            .TableRole = ClassifyTableRole(table),
            .ColumnRole = ClassifyColumnRole(column),
            .Reason = reason,
            .MatchedTokens = New List(Of String) From {matchedToken},
            .Confidence = confidence,
            .SourcePhrase = matchedToken
        }
    End Function

End Class
