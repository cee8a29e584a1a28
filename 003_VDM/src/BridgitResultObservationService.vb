' Profiles a DataTable into a BridgitResultObservation without keeping any cell value. Row and
' column coverage is cut to the disclosure policy's limits, and each covered column gets a null
' count. When the policy allows, each column also gets a distinct count built from per-value
' hashes. SQL text is reduced to a hash of its normalized form and stored as the observation's
' signature. IsCurrentForSql later recomputes that hash to tell whether an observation still
' matches a given query.
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

Friend NotInheritable Class BridgitResultObservationService
    Friend Shared Function Build(table As DataTable,
                                 workspaceId As String,
                                 runId As String,
                                 connectionName As String,
                                 reportName As String,
                                 Optional policy As BridgitDataDisclosurePolicy = Nothing,
                                 Optional sourceSql As String = "") As BridgitResultObservation
        ' Without an explicit policy the settings-based default applies, so a caller passing
        ' Nothing gets zero profiling when observation is disabled.
        Dim disclosurePolicy = If(policy, BridgitDataDisclosurePolicy.CreateQueryBuilderDefault())
        Dim observation As New BridgitResultObservation With {
            .WorkspaceId = If(workspaceId, "").Trim(),
            .RunId = If(runId, "").Trim(),
            .ConnectionName = If(connectionName, "").Trim(),
            .ReportName = If(reportName, "").Trim(),
            .SourceSqlSignature = ComputeSqlSignature(sourceSql),
            .DisclosurePolicyName = If(disclosurePolicy.PolicyName, "").Trim(),
            .DisclosureLevel = If(disclosurePolicy.DisclosureLevel, "").Trim(),
            .ContainsRawValues = False
        }

        ' A missing table still yields an observation carrying the identity fields and the SQL
        ' signature, with all counts left at zero.
        If table Is Nothing Then Return observation
        observation.ResultRowCount = table.Rows.Count
        observation.ResultColumnCount = table.Columns.Count

        ' Example: 5,000 rows under a 1,000-row limit gives rowLimit 1,000 and sets
        ' ProfileWasSampled. 80 columns under a 60-column limit profiles the first 60 by index and
        ' sets ColumnsWereTruncated. Math.Max keeps a negative policy limit from producing a
        ' negative count.
        Dim rowLimit = Math.Max(0, Math.Min(table.Rows.Count, disclosurePolicy.MaxProfileRows))
        Dim columnLimit = Math.Max(0, Math.Min(table.Columns.Count, disclosurePolicy.MaxProfileColumns))
        observation.ProfiledRowCount = rowLimit
        observation.ProfiledColumnCount = columnLimit
        observation.ProfileWasSampled = rowLimit < table.Rows.Count
        observation.ColumnsWereTruncated = columnLimit < table.Columns.Count

        For columnIndex = 0 To columnLimit - 1
            Dim sourceColumn = table.Columns(columnIndex)
            Dim columnObservation As New BridgitResultColumnObservation With {
                .ColumnName = If(sourceColumn.ColumnName, "").Trim(),
                .DataTypeName = If(sourceColumn.DataType?.FullName, "System.Object"),
                .Ordinal = sourceColumn.Ordinal,
                .ProfiledRowCount = rowLimit
            }

            ' The set stays Nothing when cardinality is not allowed. That Nothing is what later
            ' leaves DistinctCount and IsUniqueInProfile unset, so the prompt summary omits them.
            Dim distinctFingerprints As HashSet(Of String) = Nothing
            If disclosurePolicy.AllowColumnCardinality Then
                distinctFingerprints = New HashSet(Of String)(StringComparer.Ordinal)
            End If

            For rowIndex = 0 To rowLimit - 1
                Dim rawValue = table.Rows(rowIndex)(sourceColumn)
                ' Null and DBNull values are only counted, never fingerprinted, so they never add
                ' to the distinct count.
                If rawValue Is Nothing OrElse rawValue Is DBNull.Value Then
                    columnObservation.NullCount += 1
                ElseIf distinctFingerprints IsNot Nothing Then
                    distinctFingerprints.Add(ComputeValueFingerprint(rawValue))
                End If
            Next

            If distinctFingerprints IsNot Nothing Then
                columnObservation.DistinctCount = distinctFingerprints.Count
                ' Unique means every profiled row held a non-null value and no two values shared a
                ' fingerprint. Example: 3 rows holding 1, 2, 2 give DistinctCount 2 and not
                ' unique. An empty profile is never unique.
                columnObservation.IsUniqueInProfile = rowLimit > 0 AndAlso
                                                     columnObservation.NullCount = 0 AndAlso
                                                     distinctFingerprints.Count = rowLimit
            End If

            observation.Columns.Add(columnObservation)
        Next

        Return observation
    End Function

    ''' <summary>
    ''' Returns Nothing when either side has no signature, because blank SQL cannot be compared.
    ''' Otherwise it returns True only for an exact ordinal match of the two hex strings.
    ''' </summary>
    Friend Shared Function IsCurrentForSql(observation As BridgitResultObservation, sql As String) As Boolean?
        If observation Is Nothing OrElse String.IsNullOrWhiteSpace(observation.SourceSqlSignature) Then Return Nothing
        Dim currentSignature = ComputeSqlSignature(sql)
        If String.IsNullOrWhiteSpace(currentSignature) Then Return Nothing
        Return String.Equals(observation.SourceSqlSignature, currentSignature, StringComparison.Ordinal)
    End Function

    Friend Shared Function ComputeSqlSignature(sql As String) As String
        ' Normalization happens before hashing, so SQL texts that normalize to the same string
        ' share one signature. Blank input returns an empty signature, which IsCurrentForSql
        ' treats as unknown.
        Dim normalizedSql = ConnectionKnowledgeStore.NormalizeExampleSqlSignature(If(sql, ""))
        If String.IsNullOrWhiteSpace(normalizedSql) Then Return ""
        Return Net48.ToHexString(Net48.HashData(Encoding.UTF8.GetBytes(normalizedSql))).ToLowerInvariant()
    End Function

    Private Shared Function ComputeValueFingerprint(value As Object) As String
        Dim typeName = If(value?.GetType()?.FullName, "System.Object")
        ' IFormattable values render with the invariant culture so fingerprints do not shift with
        ' the current culture. The type name and a null-character separator come first, so equal
        ' text of different types, such as the integer 1 and the string "1", hash apart.
        Dim rendered = If(TypeOf value Is IFormattable, DirectCast(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture), Convert.ToString(value, CultureInfo.InvariantCulture))
        Return Net48.ToHexString(Net48.HashData(Encoding.UTF8.GetBytes(typeName & ControlChars.NullChar & rendered)))
    End Function
End Class
