' Computes a SHA-256 hash of a database schema so that two catalogs with the same tables and
' columns produce the same value. TryBuildFingerprint first resolves provider info, then builds
' the catalog synchronously through ReportBuilderSchemaContextService. It passes the catalog to
' BuildFingerprint and stamps a non-empty result onto it. BuildFingerprint writes a canonical text
' (provider kind, then sorted tables, each followed by its sorted columns) and hashes that text.
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Provides schema fingerprint services.
''' </summary>
Friend Module ReportBuilderSchemaFingerprintService

    ''' <summary>
    ''' Attempts to build fingerprint.
    ''' </summary>
    Friend Function TryBuildFingerprint(connectionName As String, ByRef providerInfo As ReportBuilderProviderInfo, ByRef fingerprint As String) As Boolean
        ' Provider info is assigned before the Try, so the caller receives it even when the
        ' fingerprint fails.
        providerInfo = ReportBuilderProviderMetadataService.ResolveProviderInfo(connectionName)
        fingerprint = ""

        Try
            Dim contextService As New ReportBuilderSchemaContextService()
            ' Blocks on the async catalog build and passes no cancellation.
            Dim catalog = contextService.BuildCatalogAsync(connectionName, Threading.CancellationToken.None, False, Nothing).GetAwaiter().GetResult()
            ' A catalog without tables counts as failure, leaving the fingerprint as "".
            If catalog Is Nothing OrElse catalog.Tables Is Nothing OrElse catalog.Tables.Count = 0 Then
                Return False
            End If

            fingerprint = BuildFingerprint(catalog, providerInfo)
            If Not String.IsNullOrWhiteSpace(fingerprint) Then
                catalog.SchemaFingerprint = fingerprint
            End If
            Return Not String.IsNullOrWhiteSpace(fingerprint)
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds fingerprint.
    ''' </summary>
    Friend Function BuildFingerprint(catalog As ReportBuilderSchemaCatalog, providerInfo As ReportBuilderProviderInfo) As String
        If catalog Is Nothing OrElse catalog.Tables Is Nothing Then
            Return ""
        End If

        Dim sb As New StringBuilder()
        ' An empty ProviderKind is not Nothing, so it is written as is; only a missing
        ' providerInfo or a Nothing kind falls back to the catalog's kind.
        sb.Append(If(providerInfo?.ProviderKind, catalog.ProviderKind)).AppendLine()

        ' Sorting tables and columns case-insensitively makes the hash independent of the order
        ' the catalog lists them in.
        For Each table In catalog.Tables.Where(Function(item) item IsNot Nothing).OrderBy(Function(item) item.NormalizedKey, StringComparer.OrdinalIgnoreCase)
            sb.Append("T|").Append(table.NormalizedKey).AppendLine()
            For Each column In table.Columns.Where(Function(item) item IsNot Nothing).OrderBy(Function(item) item.NormalizedName, StringComparer.OrdinalIgnoreCase)
                ' One line per column, for example
                ' "C|id|INT|3|PK|False||10|0|True|True|ix_a,ix_b". Absent values stay as empty
                ' fields so positions never shift, and LogicalType is written as its integer
                ' value.
                sb.Append("C|").Append(column.NormalizedName).Append("|").Append(If(column.DataType, "").Trim().ToUpperInvariant()).Append("|").Append(CInt(column.LogicalType)).Append("|").Append(If(column.IsPrimaryKey, "PK", "")).Append("|").Append(If(column.IsNullable.HasValue, column.IsNullable.Value.ToString(), "")).Append("|").Append(If(column.MaxLength.HasValue, column.MaxLength.Value.ToString(), "")).Append("|").Append(If(column.Precision.HasValue, column.Precision.Value.ToString(), "")).Append("|").Append(If(column.Scale.HasValue, column.Scale.Value.ToString(), "")).Append("|").Append(If(column.IsIndexed.HasValue, column.IsIndexed.Value.ToString(), "")).Append("|").Append(If(column.IsUnique.HasValue, column.IsUnique.Value.ToString(), "")).Append("|").Append(String.Join(",", If(column.IndexNames, New List(Of String)()).OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase))).AppendLine()
            Next
        Next

        Using sha = SHA256.Create()
            ' BitConverter gives "AB-CD-…"; removing dashes and lowercasing yields a 64-character
            ' lowercase hex string.
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(sb.ToString()))).Replace("-", "").ToLowerInvariant()
        End Using

    End Function

End Module
