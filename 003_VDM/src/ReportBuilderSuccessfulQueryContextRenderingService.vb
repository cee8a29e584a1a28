' Turns saved successful queries into plain-text context blocks, one builder method per block
' style. Each builder drops null entries, disabled entries (DisabledAtUtc set) and entries missing
' the text it needs. The survivors are written as numbered sections separated by a dashed rule,
' and the result is trimmed; empty or fully filtered input returns "". BuildContext ranks raw
' queries itself, while the Selected variants take already-ranked items and keep the caller's
' order. Only the summary builder uses the injected callbacks, and only for projection aliases.
Option Strict On
Option Explicit On
Imports System.Text

Friend NotInheritable Class ReportBuilderSuccessfulQueryContextRenderingService

    ''' <summary>
    ''' Never Nothing after construction, because the constructor substitutes a default instance.
    ''' </summary>
    Private ReadOnly _callbacks As ReportBuilderSuccessfulQueryContextRenderingCallbacks

    Friend Sub New(callbacks As ReportBuilderSuccessfulQueryContextRenderingCallbacks)
        ' Replacing a missing callbacks object here means ExtractSqlProjections only has to check
        ' the individual delegate.
        _callbacks = If(callbacks, New ReportBuilderSuccessfulQueryContextRenderingCallbacks())
    End Sub

    ''' <summary>
    ''' Ranks candidates by their text score against selectionSeed, then by UseCount, then by the
    ''' most recent LastUsedAtUtc. It then keeps one query per shape signature and renders each as a
    ''' numbered pattern.
    ''' </summary>
    Friend Function BuildContext(queries As IEnumerable(Of KnowledgeSuccessfulQuery), selectionSeed As String) As String
        If queries Is Nothing Then Return ""

        Dim ordered = queries _
            .Where(Function(item) item IsNot Nothing AndAlso Not item.DisabledAtUtc.HasValue AndAlso Not String.IsNullOrWhiteSpace(item.Sql)) _
            .OrderByDescending(Function(item) ReportBuilderKnowledgeTextScoringService.ScoreSuccessfulQueryCandidate(selectionSeed, item)) _
            .ThenByDescending(Function(item) item.UseCount) _
            .ThenByDescending(Function(item) item.LastUsedAtUtc) _
            .ToList()

        ' Returning before the builder is created keeps the empty case as "" rather than a trimmed
        ' empty buffer.
        If ordered.Count = 0 Then Return ""

        ' GroupBy keeps groups in order of first appearance and First() takes the earliest member,
        ' so the best-ranked query of each signature survives. For example, A (score 5, signature
        ' "x"), B (4, "X") and C (3, "y") render as Pattern 1 = A and Pattern 2 = C, because "x"
        ' and "X" match case-insensitively.
        Dim selected = ordered _
            .GroupBy(Function(item) ReportBuilderKnowledgeContextRenderingService.BuildSuccessfulQueryShapeSignature(item), StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group) group.First()) _
            .ToList()

        Dim builder As New StringBuilder()
        For index = 0 To selected.Count - 1
            Dim item = selected(index)
            ' The buffer is empty only before the first pattern, so the dashed separator appears
            ' between patterns, never before the first.
            If builder.Length > 0 Then
                builder.AppendLine()
                builder.AppendLine("--------------------------------------------------")
            End If

            builder.AppendLine($"Pattern {index + 1}")
            builder.AppendLine($"Description: {ReportBuilderKnowledgeContextRenderingService.BuildSuccessfulQueryDescription(item)}")

            Dim columnsSummary = ReportBuilderKnowledgeContextRenderingService.BuildResultColumnsSummary(item.ResultColumns)
            If Not String.IsNullOrWhiteSpace(columnsSummary) Then
                builder.AppendLine($"Result Columns: {columnsSummary}")
            End If

            builder.AppendLine($"SQL: {(If(item.Sql, "")).Trim()}")
        Next

        ' Trim strips the trailing newline left by the last AppendLine.
        Return builder.ToString().Trim()
    End Function

    ''' <summary>
    ''' Renders pre-ranked items in the order given, without deduplication. The first item becomes
    ''' the authoritative skeleton, and later items are labelled from "Pattern 2" onward because the
    ''' label uses index + 1.
    ''' </summary>
    Friend Function BuildSelectedContext(queries As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))) As String
        If queries Is Nothing Then Return ""

        Dim selected = queries _
            .Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing AndAlso Not item.Item.DisabledAtUtc.HasValue AndAlso Not String.IsNullOrWhiteSpace(item.Item.Sql)) _
            .ToList()

        If selected.Count = 0 Then Return ""

        Dim builder As New StringBuilder()
        For index = 0 To selected.Count - 1
            Dim query = selected(index).Item
            If builder.Length > 0 Then
                builder.AppendLine()
                builder.AppendLine("--------------------------------------------------")
            End If

            ' Only the first surviving item gets the authoritative header and the instruction to
            ' preserve its SQL skeleton.
            If index = 0 Then
                builder.AppendLine("TOP AUTHORITATIVE SUCCESSFUL QUERY")
                builder.AppendLine("Preserve this exact validated SQL skeleton unless the live schema explicitly proves that a referenced object is invalid.")
            Else
                builder.AppendLine($"Pattern {index + 1}")
            End If

            builder.AppendLine($"Description: {ReportBuilderKnowledgeContextRenderingService.BuildSuccessfulQueryDescription(query)}")
            If Not String.IsNullOrWhiteSpace(query.UserRequest) Then
                builder.AppendLine($"Matched Request: {query.UserRequest.Trim()}")
            End If
            ' The metadata line appears when either the provider or the fingerprint is present,
            ' and the missing one is shown as "unknown". Confidence uses two decimals, so 0.876
            ' prints as 0.88.
            If Not String.IsNullOrWhiteSpace(query.ProviderKind) OrElse Not String.IsNullOrWhiteSpace(query.SchemaFingerprint) Then
                builder.AppendLine($"Validated Metadata: provider={If(String.IsNullOrWhiteSpace(query.ProviderKind), "unknown", query.ProviderKind)}; schemaFingerprint={If(String.IsNullOrWhiteSpace(query.SchemaFingerprint), "unknown", query.SchemaFingerprint)}; confidence={query.ConfidenceScore:0.00}")
            End If
            Dim columnsSummary = ReportBuilderKnowledgeContextRenderingService.BuildResultColumnsSummary(query.ResultColumns)
            If Not String.IsNullOrWhiteSpace(columnsSummary) Then
                builder.AppendLine($"Result Columns: {columnsSummary}")
            End If

            Dim tableSequence = ReportBuilderSqlShapeService.ExtractSqlTableSequence(query.Sql)
            If tableSequence.Count > 0 Then
                builder.AppendLine($"Exact Tables: {String.Join(" -> ", tableSequence)}")
            End If

            builder.AppendLine("SQL:")
            ' Sql is known to be non-blank here because the filter above rejected blank SQL.
            builder.AppendLine(query.Sql.Trim())
        Next

        Return builder.ToString().Trim()
    End Function

    ''' <summary>
    ''' Condenses pre-ranked items into short summaries. It keeps the first item per shape signature
    ''' in input order and lists columns, tables, join edges, filters and ordering instead of full
    ''' SQL.
    ''' </summary>
    Friend Function BuildSelectedSummaryContext(queries As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))) As String
        If queries Is Nothing Then Return ""

        Dim selected = queries _
            .Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing AndAlso Not item.Item.DisabledAtUtc.HasValue AndAlso Not String.IsNullOrWhiteSpace(item.Item.Sql)) _
            .GroupBy(Function(item) ReportBuilderKnowledgeContextRenderingService.BuildSuccessfulQueryShapeSignature(item.Item), StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group) group.First()) _
            .ToList()

        If selected.Count = 0 Then Return ""

        Dim builder As New StringBuilder()
        builder.AppendLine("Compact summaries of additional validated successful-query patterns. Use these as source-of-truth grounding for available examples, joins, output conventions, filters, and ordering without copying unrelated literals or filters.")
        For index = 0 To selected.Count - 1
            Dim query = selected(index).Item
            ' The preamble already makes the buffer non-empty, so the separator is driven by index
            ' rather than buffer length.
            If index > 0 Then
                builder.AppendLine()
                builder.AppendLine("--------------------------------------------------")
            End If

            builder.AppendLine($"Summary {index + 1}: {ReportBuilderKnowledgeContextRenderingService.BuildSuccessfulQueryDescription(query)}")
            If Not String.IsNullOrWhiteSpace(query.UserRequest) Then
                builder.AppendLine($"Matched Request: {query.UserRequest.Trim()}")
            End If

            Dim columnsSummary = ReportBuilderKnowledgeContextRenderingService.BuildResultColumnsSummary(query.ResultColumns)
            If Not String.IsNullOrWhiteSpace(columnsSummary) Then
                builder.AppendLine($"Output Columns: {columnsSummary}")
            Else
                ' This fallback runs only when there is no result-column summary. Aliases are
                ' trimmed, blanks are dropped, and case-insensitive duplicates are removed while
                ' keeping the first spelling and its position.
                Dim projectionAliases = ExtractSqlProjections(query.Sql) _
                    .Select(Function(item) (If(item.AliasName, "")).Trim()) _
                    .Where(Function(item) Not String.IsNullOrWhiteSpace(item)) _
                    .Distinct(StringComparer.OrdinalIgnoreCase) _
                    .ToList()
                If projectionAliases.Count > 0 Then
                    builder.AppendLine($"Output Aliases: {String.Join(", ", projectionAliases)}")
                End If
            End If

            ' The top-level table sequence is preferred, and the full sequence is used only when
            ' the top-level pass finds no tables.
            Dim tableSequence = ReportBuilderSqlShapeService.ExtractTopLevelSqlTableSequence(query.Sql)
            If tableSequence.Count = 0 Then
                tableSequence = ReportBuilderSqlShapeService.ExtractSqlTableSequence(query.Sql)
            End If
            If tableSequence.Count > 0 Then
                builder.AppendLine($"Referenced Tables: {String.Join(" -> ", tableSequence)}")
            End If

            Dim joinPredicates = ReportBuilderSqlShapeService.ExtractTopLevelJoinPredicates(query.Sql)
            If joinPredicates.Count > 0 Then
                builder.AppendLine("Join Edges:")
                For Each joinPredicate In joinPredicates
                    builder.AppendLine($"- {joinPredicate.Trim()}")
                Next
            End If

            ' A WHERE clause taken from the SQL wins. The stored LastSeenFilterSummary is shown
            ' only when the SQL yields no top-level WHERE.
            Dim whereClause = ReportBuilderSqlShapeService.ExtractTopLevelWhereClause(query.Sql)
            If Not String.IsNullOrWhiteSpace(whereClause) Then
                builder.AppendLine($"Filter Hints: {whereClause.Trim()}")
            ElseIf Not String.IsNullOrWhiteSpace(query.LastSeenFilterSummary) Then
                builder.AppendLine($"Filter Hints: {query.LastSeenFilterSummary.Trim()}")
            End If

            Dim orderByClause = ReportBuilderSqlShapeService.ExtractTopLevelOrderByClause(query.Sql)
            If Not String.IsNullOrWhiteSpace(orderByClause) Then
                builder.AppendLine($"Order Hints: {orderByClause.Trim()}")
            End If
        Next

        Return builder.ToString().Trim()
    End Function

    ''' <summary>
    ''' Lists join evidence from each item's stored JoinSkeletonSignature. It filters on that
    ''' signature rather than on Sql, and items whose signature parses to no joins are skipped.
    ''' </summary>
    Friend Function BuildSelectedJoinSkeletonSupportContext(queries As IEnumerable(Of KnowledgeRetrievalRankedItem(Of KnowledgeSuccessfulQuery))) As String
        If queries Is Nothing Then Return ""

        Dim selected = queries _
            .Where(Function(item) item IsNot Nothing AndAlso item.Item IsNot Nothing AndAlso Not item.Item.DisabledAtUtc.HasValue AndAlso Not String.IsNullOrWhiteSpace(item.Item.JoinSkeletonSignature)) _
            .ToList()

        If selected.Count = 0 Then Return ""

        Dim builder As New StringBuilder()
        builder.AppendLine("Use this as join support only. Do not copy saved filters, row limits, or output columns unless the current request explicitly asks for them.")

        ' Counts rendered items only, so numbering and separators have no gaps. If items 1 and 3
        ' have joins and item 2 has none, the output shows Join Evidence 1 and Join Evidence 2.
        Dim emitted = 0
        For index = 0 To selected.Count - 1
            Dim query = selected(index).Item
            Dim joins = ReportBuilderSqlShapeService.ExtractJoinSkeletonJoins(query.JoinSkeletonSignature)
            If joins.Count = 0 Then Continue For

            If emitted > 0 Then
                builder.AppendLine()
                builder.AppendLine("--------------------------------------------------")
            End If
            emitted += 1

            builder.AppendLine($"Join Evidence {emitted}: source=successful_query; confidence={query.ConfidenceScore:0.00}; schemaFingerprint={If(String.IsNullOrWhiteSpace(query.SchemaFingerprint), "unknown", query.SchemaFingerprint)}")
            If Not String.IsNullOrWhiteSpace(query.UserRequest) Then
                builder.AppendLine($"Matched Request: {query.UserRequest.Trim()}")
            End If

            Dim tables = ReportBuilderSqlShapeService.ExtractJoinSkeletonTables(query.JoinSkeletonSignature)
            ' Falls back to the table order parsed from the SQL when the skeleton signature names
            ' no tables.
            If tables.Count = 0 Then
                tables = ReportBuilderSqlShapeService.ExtractSqlTableSequence(query.Sql)
            End If
            If tables.Count > 0 Then
                builder.AppendLine($"Validated Tables: {String.Join(" -> ", tables)}")
            End If

            builder.AppendLine("Validated Joins:")
            For Each joinText In joins
                builder.AppendLine($"- {joinText}")
            Next
        Next

        ' If every item was skipped for having no joins, the result is the preamble line alone
        ' rather than "".
        Return builder.ToString().Trim()
    End Function

    ''' <summary>
    ''' Returns an empty list both when no delegate is configured and when the delegate returns
    ''' Nothing, so the caller can always enumerate the result.
    ''' </summary>
    Private Function ExtractSqlProjections(sql As String) As List(Of SqlProjectionInfo)
        If _callbacks.ExtractSqlProjections Is Nothing Then Return New List(Of SqlProjectionInfo)
        Return If(_callbacks.ExtractSqlProjections.Invoke(sql), New List(Of SqlProjectionInfo)())
    End Function

End Class

''' <summary>
''' Holds a Handled flag and an assistant message; the message starts as an empty string rather than
''' Nothing.
''' </summary>
Friend NotInheritable Class ReportBuilderSuccessfulQueryFeedbackResult

    Public Property Handled As Boolean
    Public Property AssistantMessage As String = ""

End Class
