' Renders knowledge example reports into a plain-text block for a prompt. BuildExplicitContext
' drops examples that have no SQL and numbers the rest. For each one it writes name, description,
' prompt and view lines, then either the full SQL template or the compact summary from
' BuildCompactSqlGuidance, followed by imported layout sections where the example carries layout
' knowledge. SQL parsing and trimming go through injected callbacks, wrapped by private methods
' that turn a missing callback or a Nothing result into an empty list or string. Description and
' request lengths are limited by values set at construction.
Imports System.Text

Friend NotInheritable Class ReportBuilderExampleContextRenderingService

    Private ReadOnly _callbacks As ReportBuilderExampleContextRenderingCallbacks
    Private ReadOnly _maxExampleDescriptionCharacters As Integer
    Private ReadOnly _maxExampleRequestCharacters As Integer

    Public Sub New(callbacks As ReportBuilderExampleContextRenderingCallbacks, maxExampleDescriptionCharacters As Integer, maxExampleRequestCharacters As Integer)
        ' A null callbacks object is replaced by an empty one, so each wrapper takes its fallback
        ' path instead of throwing.
        _callbacks = If(callbacks, New ReportBuilderExampleContextRenderingCallbacks())
        _maxExampleDescriptionCharacters = maxExampleDescriptionCharacters
        _maxExampleRequestCharacters = maxExampleRequestCharacters
    End Sub

    Friend Function BuildExplicitContext(examples As IEnumerable(Of KnowledgeExampleReport), layoutScope As ReportBuilderImportedLayoutScope, Optional renderMode As ReportBuilderExampleRenderMode = ReportBuilderExampleRenderMode.GuidanceCompact) As String
        If examples Is Nothing Then Return ""
        ' Filtering happens before numbering, so "Example N" counts only kept items. For example,
        ' inputs A, Nothing, B with a blank template, and C render as Example 1 = A and Example 2
        ' = C.
        Dim exampleList As List(Of KnowledgeExampleReport) =
            examples.Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.SqlTemplate)).ToList()
        If exampleList.Count = 0 Then Return ""
        ' Built once before the loop. Ids are matched case-insensitively, so "ex1" and "EX1" are
        ' treated as the same anchor.
        Dim layoutAnchorIds As New HashSet(Of String)(
            exampleList.Where(Function(item) ReportBuilderImportedLayoutContextHelper.HasImportedLayoutKnowledge(item)).Select(Function(item) item.Id),
            StringComparer.OrdinalIgnoreCase)
        Dim builder As New StringBuilder()
        For index As Integer = 0 To exampleList.Count - 1
            Dim example = exampleList(index)
            ' The separator goes only between examples, never before the first one.
            If builder.Length > 0 Then
                builder.AppendLine()
                builder.AppendLine("--------------------------------------------------")
            End If
            builder.AppendLine($"Example {index + 1}")
            builder.AppendLine($"Name: {If(String.IsNullOrWhiteSpace(example.Name), "(unnamed)", example.Name.Trim())}")
            If Not String.IsNullOrWhiteSpace(example.Description) Then
                builder.AppendLine($"Description: {TrimForPrompt(example.Description, _maxExampleDescriptionCharacters)}")
            End If
            If Not String.IsNullOrWhiteSpace(example.UserRequest) Then
                builder.AppendLine($"Example Prompt: {TrimForPrompt(example.UserRequest, _maxExampleRequestCharacters)}")
            End If
            If Not String.IsNullOrWhiteSpace(example.SourceViewName) Then
                builder.AppendLine($"Imported VDM View Name (not necessarily a database object): {example.SourceViewName.Trim()}")
            End If
            ' Only DirectReuseFull emits the template verbatim. Every other mode, including the
            ' default GuidanceCompact, gets the compact summary.
            If renderMode = ReportBuilderExampleRenderMode.DirectReuseFull Then
                builder.AppendLine("Executable SQL Template:")
                builder.AppendLine(example.SqlTemplate.Trim())
            Else
                builder.AppendLine("SQL Guidance:")
                builder.AppendLine(BuildCompactSqlGuidance(example.SqlTemplate))
            End If
            If layoutAnchorIds.Contains(example.Id) Then
                ReportBuilderImportedLayoutContextHelper.AppendImportedLayoutSections(builder, example, layoutScope)
            End If
        Next
        ' The final Trim removes the newline left by the last AppendLine.
        Return builder.ToString().Trim()
    End Function

    Friend Function BuildCompactSqlGuidance(sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return "- No SQL template was available."
        Dim lines As New List(Of String)()
        ' Blank or missing aliases are dropped, and duplicates are removed case-insensitively, so
        ' projections aliased Total, total and Name list as "Total, Name".
        Dim outputAliases As List(Of String) = ExtractSqlProjections(sql).
            Select(Function(item) If(item.AliasName, "").Trim()).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        If outputAliases.Count > 0 Then
            lines.Add($"- Output aliases: {String.Join(", ", outputAliases)}")
        End If
        Dim tables As List(Of String) = ExtractTopLevelSqlTableSequence(sql)
        If tables.Count > 0 Then
            ' Tables are chained with " -> " in the order the callback returned them.
            lines.Add($"- Referenced tables: {String.Join(" -> ", tables)}")
        End If
        Dim joinPredicates As List(Of String) = ExtractTopLevelJoinPredicates(sql)
        If joinPredicates.Count > 0 Then
            lines.Add("- Join edges:")
            For Each joinPredicate In joinPredicates
                lines.Add($"  - {joinPredicate.Trim()}")
            Next
        End If
        Dim whereClause As String = ExtractTopLevelWhereClause(sql)
        If Not String.IsNullOrWhiteSpace(whereClause) Then
            lines.Add($"- Filter hints: {whereClause.Trim()}")
        End If
        Dim orderByClause As String = ExtractTopLevelOrderByClause(sql)
        If Not String.IsNullOrWhiteSpace(orderByClause) Then
            lines.Add($"- Order hints: {orderByClause.Trim()}")
        End If
        ' When no extractor yields anything, for example because all callbacks are unset, the
        ' whole trimmed SQL is used untruncated.
        If lines.Count = 0 Then
            lines.Add($"- SQL shape preview: {If(sql, "").Trim()}")
        End If
        ' Lines are joined with CRLF, while BuildExplicitContext's AppendLine uses the platform
        ' newline.
        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Each wrapper below returns an empty list or string both when the callback is unset and when
    ''' it returns Nothing.
    ''' </summary>
    Private Function ExtractSqlProjections(sql As String) As List(Of SqlProjectionInfo)
        If _callbacks.ExtractSqlProjections Is Nothing Then Return New List(Of SqlProjectionInfo)()
        Return If(_callbacks.ExtractSqlProjections(sql), New List(Of SqlProjectionInfo)())
    End Function

    Private Function ExtractTopLevelSqlTableSequence(sql As String) As List(Of String)
        If _callbacks.ExtractTopLevelSqlTableSequence Is Nothing Then Return New List(Of String)()
        Return If(_callbacks.ExtractTopLevelSqlTableSequence(sql), New List(Of String)())
    End Function

    Private Function ExtractTopLevelJoinPredicates(sql As String) As List(Of String)
        If _callbacks.ExtractTopLevelJoinPredicates Is Nothing Then Return New List(Of String)()
        Return If(_callbacks.ExtractTopLevelJoinPredicates(sql), New List(Of String)())
    End Function

    Private Function ExtractTopLevelWhereClause(sql As String) As String
        If _callbacks.ExtractTopLevelWhereClause Is Nothing Then Return ""
        ' The result is trimmed here and trimmed again where BuildCompactSqlGuidance uses it.
        Return If(_callbacks.ExtractTopLevelWhereClause(sql), "").Trim()
    End Function

    Private Function ExtractTopLevelOrderByClause(sql As String) As String
        If _callbacks.ExtractTopLevelOrderByClause Is Nothing Then Return ""
        Return If(_callbacks.ExtractTopLevelOrderByClause(sql), "").Trim()
    End Function

    Private Function BuildSqlPreview(sql As String, maxLength As Integer) As String
        If _callbacks.BuildSqlPreview Is Nothing Then Return If(sql, "").Trim()
        Return _callbacks.BuildSqlPreview(sql, Integer.MaxValue)
    End Function

    ''' <summary>
    ''' The fallback trims, cuts to maxLength, then trims again, so the result can be shorter than
    ''' the limit. For example, "  abc def  " with a limit of 4 becomes "abc " and then "abc". A
    ''' limit of zero or less disables the cut. A supplied callback receives the untrimmed value.
    ''' </summary>
    Private Function TrimForPrompt(value As String, maxLength As Integer) As String
        If _callbacks.TrimForPrompt Is Nothing Then
            Dim normalized As String = If(value, "").Trim()
            If maxLength > 0 AndAlso normalized.Length > maxLength Then
                Return normalized.Substring(0, maxLength).Trim()
            End If
            Return normalized
        End If
        Return _callbacks.TrimForPrompt(value, maxLength)
    End Function

End Class
