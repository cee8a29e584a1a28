' Prepares saved knowledge entries for an external semantic index and checks what may be reused
' there. Schema column entries are folded into their table entries under a per-table character
' budget. Hashes serve as document ids, text revisions and source signatures, so a stored
' embedding is reused only while its signature still matches. Client-supplied vectors are checked
' and scaled to unit length, and a legacy index file is read only when it is 64 MiB or smaller.
' Option Compare Text makes the plain = and <> string comparisons and Select Case matches in this
' file ignore case.
Option Compare Text

Imports System.Buffers.Binary
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports DevExpress.AIIntegration
Imports ModelContextProtocol

Partial Friend NotInheritable Class VdmMcpKnowledgeService

    ''' <summary>
    ''' These two caps are applied by ExceedsExternalLimits; the table fold below targets 7,600,000
    ''' characters to leave room under the character cap.
    ''' </summary>
    Private Const MaxExternalDocuments As Integer = 20000
    Private Const MaxExternalCharacters As Long = 8000000
    ''' <summary>
    ''' These bound each folded table document in FoldSchemaColumnsIntoTables, whatever the number
    ''' of tables.
    ''' </summary>
    Private Const MaxTableDocumentCharacters As Integer = 4000
    Private Const MinTableDocumentCharacters As Integer = 400

    Friend Const DiscoverySchemaField As String = "SchemaDiscoveryQuery"
    Friend Const DiscoveryJoinField As String = "PreferredJoinDiscoveryQuery"
    Friend Const MaxDiscoverySqlLength As Integer = 60000
    Private ReadOnly configuration As VdmMcpRuntimeConfiguration
    Private ReadOnly snapshots As Dictionary(Of String, VdmMcpKnowledgeSnapshot)
    Private Const IndexNotice As String = "MCP reads saved evidence from both stores. Edits and votes go to this connection's MCP Knowledge. To embed new or changed MCP content, prepare the external index and upload client-generated vectors. Publish an entry to Bridgit only when the user explicitly requests that destination."
    Friend Const VoteSource As String = "vdm_mcp_validated_execution"
    Friend Shared ReadOnly PrepareForegroundBudget As TimeSpan = TimeSpan.FromSeconds(40)
    Friend Shared ReadOnly SchemaRefreshForegroundBudget As TimeSpan = TimeSpan.FromSeconds(20)
    ''' <summary>
    ''' The ordinal comparer keeps key lookups case-sensitive, unlike the file-wide Option Compare
    ''' Text.
    ''' </summary>
    Private Shared ReadOnly Collections As New Dictionary(Of String, String)(StringComparer.Ordinal) From {
       {"join_rules", "JoinRules"}, {"schema_vocabulary", "SchemaVocabulary"},
       {"example_reports", "ExampleReports"}, {"successful_queries", "SuccessfulQueries"},
       {"repair_lessons", "RepairLessons"}, {"memories", "UserMemories"}
    }
    ''' <summary>
    ''' Editable field names per collection; repair_lessons maps to an empty array, so it has no
    ''' editable fields.
    ''' </summary>
    Private Shared ReadOnly Editable As New Dictionary(Of String, String())(StringComparer.Ordinal) From {
       {"join_rules", "FromTable,FromColumn,JoinType,ToTable,ToColumn,AppliesWhen,Notes,JoinStatement,IsPreferred".Split(","c)},
       {"schema_vocabulary", "Term,Variants,Scope,AppliesTo,Notes,Meaning,Units,RowGrain,RelationshipMultiplicity,AggregationGuidance,EvidenceSource".Split(","c)},
       {"example_reports", "Name,Description,UserRequest,SqlTemplate".Split(","c)},
       {"memories", "Content,Kind,Importance".Split(","c)},
       {"successful_queries", "Title,Description,SearchPhrases,OutputSummary,FilterSummary,Explanation".Split(","c)},
       {"repair_lessons", Array.Empty(Of String)()}
    }

    ''' <summary>
    ''' More than 20,000 entries fails at once without summing. Otherwise retrieval text lengths are
    ''' summed as Long, with null text counted as zero.
    ''' </summary>
    Private Shared Function ExceedsExternalLimits(entries As IReadOnlyCollection(Of KnowledgeRetrievalIndexEntry)) As Boolean
        If entries.Count <= MaxExternalDocuments Then
            Return entries.Sum(Function(entry) CLng(If(entry.RetrievalText, String.Empty).Length)) > MaxExternalCharacters
        End If
        Return True
    End Function

    ''' <summary>
    ''' Drops the text from the last dot onward, so "dbo.Orders.Id" gives "dbo.Orders". A SourceId
    ''' without a dot after its first character would make Substring throw, which is why callers
    ''' filter first.
    ''' </summary>
    Private Shared Function ColumnTableKey(entry As KnowledgeRetrievalIndexEntry) As String
        Return entry.SourceId.Substring(0, entry.SourceId.LastIndexOf("."c))
    End Function

    Private Shared Sub FoldSchemaColumnsIntoTables(entries As List(Of KnowledgeRetrievalIndexEntry))
        Dim columns As List(Of KnowledgeRetrievalIndexEntry) = entries.Where(Function(entry) entry.Category = "schema_column").ToList()
        Dim tables As List(Of KnowledgeRetrievalIndexEntry) = entries.Where(Function(entry) entry.Category = "schema_table").ToList()
        ' Both kinds must be present; otherwise the list is left unchanged and column entries stay
        ' as they are.
        If columns.Count <> 0 AndAlso tables.Count <> 0 Then
            Dim columnsByTable As ILookup(Of String, KnowledgeRetrievalIndexEntry) = columns.Where(Function(entry) entry.SourceId IsNot Nothing AndAlso entry.SourceId.LastIndexOf("."c) > 0).ToLookup(Function(entry) ColumnTableKey(entry), StringComparer.Ordinal)
            Dim otherCharacters As Long = entries.Where(Function(entry) entry.Category <> "schema_column" AndAlso entry.Category <> "schema_table").Sum(Function(entry) CLng(If(entry.RetrievalText, String.Empty).Length))
            ' The space left after other categories is split evenly across tables and then clamped
            ' to 400..4000. Example: other text of 600,000 characters and 2,000 tables gives
            ' (7,600,000 − 600,000) \ 2,000 = 3,500. If other text exceeds 7,600,000, the negative
            ' share clamps to 400.
            Dim budget As Integer = CInt(Math.Max(CLng(MinTableDocumentCharacters), Math.Min(CLng(MaxTableDocumentCharacters), (7600000L - otherCharacters) \ tables.Count)))
            For Each table As KnowledgeRetrievalIndexEntry In tables
                Dim builder As New StringBuilder(table.RetrievalText)
                ' A table with no matching columns gets an empty sequence from the lookup.
                ' Matching is ordinal, so the text before a column's last dot must equal the
                ' table's SourceId exactly.
                Dim fields As List(Of KnowledgeRetrievalIndexEntry) = columnsByTable(table.SourceId).ToList()
                If fields.Count > 0 Then
                    builder.Append(" | fields:")
                End If
                Dim appended As Integer = 0
                Dim text As String
                For Each field As KnowledgeRetrievalIndexEntry In fields
                    Dim fieldText As String = field.RetrievalText
                    ' Strips the repeated "schema column <table>" lead so only the column part is
                    ' spent against the budget.
                    Dim prefix As String = "schema column " & table.DisplayName & " "
                    If fieldText.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                        fieldText = fieldText.Substring(prefix.Length)
                    End If
                    ' The 2 covers the "; " separator. Appending stops at the first field that
                    ' does not fit, so later and shorter fields are dropped as well.
                    If builder.Length + fieldText.Length + 2 > budget Then
                        Exit For
                    End If
                    builder.Append(If(appended = 0, " ", "; ")).Append(fieldText)
                    appended += 1
                Next
                ' This suffix and a long table text can push past the budget; the trim below
                ' restores the limit.
                If appended < fields.Count Then
                    builder.Append(String.Format(" (+{0} more fields)", fields.Count - appended))
                End If
                text = builder.ToString()
                If text.Length > budget Then
                    text = text.Substring(0, budget)
                End If
                ' Mixing the folded text and a granularity marker into the signature changes it
                ' whenever the fold changes. Compatible then rejects embeddings made for the old
                ' text.
                table.SourceSignature = Hash(Encoding.UTF8.GetBytes(table.SourceSignature & vbLf & "table_granularity" & vbLf & text))
                table.RetrievalText = text
            Next
            ' Removes every column entry, including ones left out of the lookup for lacking a
            ' dotted SourceId.
            entries.RemoveAll(Function(entry) entry.Category = "schema_column")
        End If
    End Sub

    Private Shared Function SchemaRevision(value As VdmMcpConnectionSnapshot) As String
        ' Any change to the provider type or to any object snapshot gives a different revision.
        Return Hash(JsonSerializer.SerializeToUtf8Bytes(New With {Key .provider = value.ProviderType, Key .objects = value.Objects}))
    End Function

    Private Shared Function BuildMetadataCatalog(schema As VdmMcpConnectionSnapshot, fingerprint As String) As ReportBuilderSchemaCatalog
        Dim catalog As New ReportBuilderSchemaCatalog With {
            .ConnectionName = schema.ConnectionId,
            .ProviderName = schema.ProviderType,
            .SchemaFingerprint = fingerprint,
            .LastRefreshedAtUtc = schema.SchemaRefreshedAtUtc?.UtcDateTime
        }
        For Each objectSnapshot As VdmMcpObjectSnapshot In schema.Objects
            ' Only non-blank parts are joined. For example, a blank catalog, schema "dbo" and name
            ' "Orders" give "dbo.Orders", and columns become "dbo.Orders.<column>".
            Dim tableKey As String = String.Join(".", New String() {objectSnapshot.Catalog, objectSnapshot.Schema, objectSnapshot.Name}.Where(Function(v) Not String.IsNullOrWhiteSpace(v)))
            catalog.Tables.Add(New ReportBuilderSchemaTableMetadata With {
                .Key = tableKey,
                .Description = objectSnapshot.Description,
                .Columns = objectSnapshot.Columns.Select(Function(column) New ReportBuilderSchemaColumnMetadata With {.Key = tableKey & "." & column.Name, .Description = column.Description}).ToList()
            })
        Next
        Return catalog
    End Function

    ''' <summary>
    ''' Singular entry categories map to collection keys. Schema-derived and unknown categories
    ''' return Nothing.
    ''' </summary>
    Private Shared Function ExternalCategory(category As String) As String
        Select Case category
            Case "join_rule"
                Return "join_rules"
            Case "example_report"
                Return "example_reports"
            Case "successful_query"
                Return "successful_queries"
            Case "repair_lesson"
                Return "repair_lessons"
            Case "memory"
                Return "memories"
            Case Else
                Return Nothing
        End Select
    End Function

    Private Shared Function DocumentId(entry As KnowledgeRetrievalIndexEntry) As String
        Return DocumentId(entry.Category, entry.SourceId)
    End Function

    ''' <summary>
    ''' The line feed separates category and source id, so the id depends only on identity and stays
    ''' the same when the text changes.
    ''' </summary>
    Private Shared Function DocumentId(category As String, sourceId As String) As String
        Return Hash(Encoding.UTF8.GetBytes(category & vbLf & sourceId))
    End Function

    Private Shared Function TextRevision(entry As KnowledgeRetrievalIndexEntry) As String
        Return Hash(Encoding.UTF8.GetBytes(entry.RetrievalText))
    End Function

    ''' <summary>
    ''' An embedding is reused only when all of these hold: the length equals dimensions, at least
    ''' one value is nonzero, every value is finite, the model matches, and it was built from the
    ''' current source signature. Under Option Compare Text, the model and signature comparisons
    ''' ignore case.
    ''' </summary>
    Private Shared Function Compatible(entry As KnowledgeRetrievalIndexEntry, model As String, dimensions As Integer) As Boolean
        If entry.Embedding IsNot Nothing AndAlso entry.Embedding.Count = dimensions Then
            If entry.Embedding.Any(Function(v) Not (v = 0.0F)) Then
                If entry.Embedding.All(Function(v) Net48.IsFinite(v)) AndAlso entry.EmbeddingModel = model Then
                    Return entry.EmbeddingSourceSignature = entry.SourceSignature
                End If
            End If
        End If
        Return False
    End Function

    Private Shared Function IsCurrentExternalEntry(entry As KnowledgeRetrievalIndexEntry, snapshot As VdmMcpKnowledgeSnapshot) As Boolean
        Select Case entry.Category
            ' Schema-derived entries need only be enabled. Other entries must also still be active
            ' in the snapshot under their mapped collection.
            Case "schema_table", "schema_column", "profile_guidance", "schema_guidance", "schema_source"
                Return entry.IsEnabled
            Case Else
                Return entry.IsEnabled AndAlso snapshot.HasActiveEntry(ExternalCategory(entry.Category), entry.SourceId)
        End Select
    End Function

    Private Shared Function CheckedVector(values As Double(), dimensions As Integer) As List(Of Single)
        If dimensions < 1 OrElse dimensions > 4096 OrElse values Is Nothing OrElse values.Length <> dimensions OrElse values.Any(Function(v) Not Net48.IsFinite(v)) Then
            Throw New McpException("Supply a finite numeric vector with exactly the declared 1..4096 dimensions.")
        End If
        ' Dividing by the largest magnitude before squaring keeps the sum from overflowing;
        ' dividing by the norm then gives unit length. Example: [3, 4] scales by 4 to [0.75, 1],
        ' the norm is 1.25, and the result is [0.6, 0.8].
        Dim scale As Double = values.Max(Function(v) Math.Abs(v))
        If scale = 0.0R Then
            Throw New McpException("Zero vectors cannot be used for semantic retrieval.")
        End If
        Dim norm As Double = Math.Sqrt(values.Sum(Function(v) (v / scale) * (v / scale)))
        Return values.Select(Function(v) CSng(v / scale / norm)).ToList()
    End Function

    Private Shared Function ReadLegacyExternal(path As String) As Byte()
        Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' The size check comes before allocation, so the CInt conversion cannot overflow.
            ' FileShare.Read lets other readers open the file at the same time.
            If stream.Length > 67108864L Then
                Throw New McpException("Legacy external knowledge index exceeds 64 MiB.")
            End If
            Dim buffer As Byte() = New Byte(CInt(stream.Length) - 1) {}
            ' ReadExactly either fills the whole buffer or throws, so a short read never returns a
            ' partly filled array.
            stream.ReadExactly(buffer)
            Return buffer
        End Using
    End Function
End Class
