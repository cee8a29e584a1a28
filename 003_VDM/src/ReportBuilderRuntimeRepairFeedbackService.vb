' Decides whether runtime repair feedback should be suppressed by matching its first line, a
' prefixed JSON marker, against the pending repair state in a BuilderChatContext.
' BuildDatabaseErrorMarker writes that marker and ReadFeedbackBody returns the text after it, so
' both must use the same prefix and keys. Every reader first goes through UnwrapFeedback, which
' normalizes line endings to LF and strips a ```text fence.
Option Compare Text

Imports System.Text.Json.Nodes

Friend NotInheritable Class ReportBuilderRuntimeRepairFeedbackCallbacks
    Friend Property LooksLikeReadOnlySql As Func(Of String, Boolean)
    Friend Property ExtractVdmAdvancedQueryDateTokens As Func(Of String, List(Of String))
    Friend Property TrimForPrompt As Func(Of String, Integer, String)
End Class

''' <summary>
''' Validates runtime repair feedback against the current database SQL failure.
''' </summary>
Friend NotInheritable Class ReportBuilderRuntimeRepairFeedbackService
    Private Const DatabaseFeedbackPrefix As String = "[[VDM_DATABASE_SQL_ERROR_V1]]"

    Private ReadOnly _callbacks As ReportBuilderRuntimeRepairFeedbackCallbacks

    Friend Sub New(callbacks As ReportBuilderRuntimeRepairFeedbackCallbacks)
        ' A null argument is replaced by an empty instance, so _callbacks is never Nothing.
        _callbacks = If(callbacks, New ReportBuilderRuntimeRepairFeedbackCallbacks())
    End Sub

    Friend Function ShouldSuppressRuntimeRepairFeedback(context As ReportBuilderRequestContext,
                                                        feedback As String,
                                                        builderContext As BuilderChatContext) As Boolean
        ' A missing key gives a null node, and bad JSON or a wrong value type throws. All of these
        ' land in the empty Catch, so malformed feedback is suppressed instead of raising an
        ' error.
        Try
            Dim firstLine = UnwrapFeedback(feedback).Split(ControlChars.Lf)(0)
            If builderContext IsNot Nothing AndAlso firstLine.StartsWith(DatabaseFeedbackPrefix, StringComparison.Ordinal) Then
                Dim marker = JsonNode.Parse(firstLine.Substring(DatabaseFeedbackPrefix.Length)).AsObject()
                ' Under Option Compare Text these string = tests ignore case. Feedback is kept
                ' only when every field matches the current pending repair. For example, if
                ' PendingRepairFailedSql changed after the marker was built, the sql_signature
                ' values differ and the feedback is suppressed.
                If marker("repair_chain_id").GetValue(Of String)() = builderContext.PendingRepairChainId AndAlso
                   Not String.IsNullOrWhiteSpace(builderContext.PendingRepairChainId) AndAlso
                   marker("conversation_id").GetValue(Of String)() = builderContext.ConversationInstanceId AndAlso
                   marker("request_revision").GetValue(Of Long)() = builderContext.LatestUserRequestRevision AndAlso
                   builderContext.PendingRepairSourceUserRequestRevision = builderContext.LatestUserRequestRevision AndAlso
                   marker("sql_signature").GetValue(Of String)() = ReportBuilderSqlAuthority.Signature(builderContext.PendingRepairFailedSql) AndAlso
                   String.Equals(builderContext.PendingRepairConnectionName, context?.ConnectionName, StringComparison.OrdinalIgnoreCase) AndAlso
                   {"database_validation", "database_execution"}.Contains(builderContext.PendingRepairValidationSource, StringComparer.Ordinal) Then Return False
            End If
        Catch
        End Try
        If context IsNot Nothing Then
            ' This records the reason on the request context for every suppressed case, including
            ' parse failures and a null builderContext.
            context.SuppressedRuntimeRepairFeedbackSummary = "The feedback does not identify a current host-confirmed database SQL failure."
        End If
        Return True
    End Function

    ''' <summary>
    ''' The marker is a single line with no LF, and the feedback body must follow it after a line
    ''' break for ReadFeedbackBody to find it.
    ''' </summary>
    Friend Shared Function BuildDatabaseErrorMarker(context As BuilderChatContext) As String
        Return DatabaseFeedbackPrefix & (New JsonObject From {
            {"repair_chain_id", context.PendingRepairChainId},
            {"conversation_id", context.ConversationInstanceId},
            {"request_revision", context.LatestUserRequestRevision},
            {"sql_signature", ReportBuilderSqlAuthority.Signature(context.PendingRepairFailedSql)}
        }).ToJsonString()
    End Function

    Friend Shared Function ReadFeedbackBody(feedback As String) As String
        Dim text = UnwrapFeedback(feedback)
        If Not text.StartsWith(DatabaseFeedbackPrefix, StringComparison.Ordinal) Then Return text
        Dim lineBreak = text.IndexOf(ControlChars.Lf)
        ' A marker with no following line yields an empty body.
        Return If(lineBreak < 0, "", text.Substring(lineBreak + 1)).Trim()
    End Function

    Private Shared Function UnwrapFeedback(feedback As String) As String
        Dim text = If(feedback, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Trim()
        If text.StartsWith("```text" & vbLf, StringComparison.Ordinal) AndAlso text.EndsWith(vbLf & "```", StringComparison.Ordinal) Then
            ' The 8 strips "```text" plus LF, and 12 is those 8 plus the 4 of LF and "```". For
            ' example, "```text\nabc\n```" has length 15, so Substring(8, 3) gives "abc".
            text = text.Substring(8, text.Length - 12).Trim()
        End If
        Return text
    End Function

    ''' <summary>
    ''' A null context or SlashCommand returns False before any flag is read.
    ''' </summary>
    Friend Function ShouldContinueAfterSuppressedFeedback(context As ReportBuilderRequestContext) As Boolean
        Return context IsNot Nothing AndAlso context.SlashCommand IsNot Nothing AndAlso
               context.ContinueAfterSuppressedRuntimeRepairFeedback AndAlso context.SlashCommand.IsSlashCommand AndAlso
               context.SlashCommand.IsValid
    End Function

    ''' <summary>
    ''' This returns False for every input, including null.
    ''' </summary>
    Friend Shared Function IsRuntimeConnectionStateExecutionFeedback(feedback As String) As Boolean
        Return False
    End Function

End Class
