' Splits SQL text into tokens (words, quoted literals, comments, numbers and operators), skipping
' whitespace. The token sequence is then used both to test whether two SQL texts differ only in
' spacing and to build a hash signature. Record keeps, per chat, the last SQL that arrived with a
' response id in a process-wide dictionary. A later Record without an id inherits that id when its
' SQL is formatting-equivalent, then logs the boundary, provenance, source, id and signature
' through the chat logger.
Option Compare Text

Imports System.Collections.Concurrent
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Friend NotInheritable Class ReportBuilderSqlAuthority
    ''' <summary>
    ''' Shared by every caller and thread, and keyed ordinally by chat id. Each chat holds one
    ''' origin, which is replaced whenever a response id is recorded.
    ''' </summary>
    Private Shared ReadOnly Origins As New ConcurrentDictionary(Of String, ModelOrigin)(StringComparer.Ordinal)

    Friend NotInheritable Class Token
        Friend Property Text As String
        Friend Property Offset As Integer
        Friend Property IsWord As Boolean
        Friend Property IsComment As Boolean
    End Class

    Private NotInheritable Class ModelOrigin
        Friend Property Sql As String
        Friend Property ResponseId As String
    End Class

    ''' <summary>
    ''' A null or empty input gives an empty list. Comments are kept as tokens with IsComment set,
    ''' so comment text counts toward equivalence and signatures. Unterminated comments, literals
    ''' and dollar bodies run to the end of the text.
    ''' </summary>
    Friend Shared Function Tokens(sql As String) As List(Of Token)
        Dim result As New List(Of Token)
        Dim text = If(sql, "")
        Dim index = 0
        While index < text.Length
            If Char.IsWhiteSpace(text(index)) Then
                index += 1
                Continue While
            End If
            Dim start = index
            Dim word = False
            Dim comment = False
            ' A line comment stops before the first CR or LF, so the line break is not part of the
            ' token.
            If index + 1 < text.Length AndAlso text.Substring(index, 2) = "--" Then
                comment = True
                While index < text.Length AndAlso text(index) <> ControlChars.Lf AndAlso text(index) <> ControlChars.Cr
                    index += 1
                End While
            ElseIf index + 1 < text.Length AndAlso text.Substring(index, 2) = "/*" Then
                comment = True
                Dim depth = 1
                index += 2
                While index < text.Length AndAlso depth > 0
                    If index + 1 < text.Length AndAlso text.Substring(index, 2) = "/*" Then
                        depth += 1
                        index += 2
                    ElseIf index + 1 < text.Length AndAlso text.Substring(index, 2) = "*/" Then
                        depth -= 1
                        index += 2
                    Else
                        index += 1
                    End If
                End While
            ElseIf text(index) = "'"c OrElse text(index) = """"c OrElse text(index) = "`"c OrElse
                   (text(index) = "["c AndAlso text.IndexOf("]"c, index + 1) >= 0) Then
                Dim closeChar = If(text(index) = "["c, "]"c, text(index))
                index += 1
                While index < text.Length
                    If text(index) = closeChar Then
                        index += 1
                        If index < text.Length AndAlso text(index) = closeChar Then
                            index += 1
                        Else
                            Exit While
                        End If
                    Else
                        index += 1
                    End If
                End While
            Else
                ' A $tag$ or $$ opener consumes everything through the next identical delimiter.
                ' For example, "$fn$ select 1 $fn$" becomes one token.
                Dim declaredBody = If(text(index) = "$"c, System.Text.RegularExpressions.Regex.Match(text.Substring(index), "^\$(?:[A-Za-z_][A-Za-z0-9_]*)?\$"), Nothing)
                ' A ?name? placeholder is kept as one token rather than split into "?" and a word.
                Dim substitutionToken = If(text(index) = "?"c, System.Text.RegularExpressions.Regex.Match(text.Substring(index), "^\?[A-Za-z][A-Za-z0-9_]*\?"), Nothing)
                If declaredBody IsNot Nothing AndAlso declaredBody.Success Then
                    Dim closeOffset = text.IndexOf(declaredBody.Value, index + declaredBody.Length, StringComparison.Ordinal)
                    index = If(closeOffset < 0, text.Length, closeOffset + declaredBody.Length)
                ElseIf substitutionToken IsNot Nothing AndAlso substitutionToken.Success Then
                    index += substitutionToken.Length
                ElseIf Char.IsDigit(text(index)) OrElse
                       (text(index) = "."c AndAlso index + 1 < text.Length AndAlso Char.IsDigit(text(index + 1))) Then
                    ' Covers hex values, decimals, leading-dot decimals and exponents, so "0x1F",
                    ' ".5" and "1.5e3" each form a single token.
                    Dim numberMatch = System.Text.RegularExpressions.Regex.Match(
                        text.Substring(index),
                        "^(?:0[xX][0-9A-Fa-f]+|(?:[0-9]+(?:\.[0-9]*)?|\.[0-9]+)(?:[eE][+-]?[0-9]+)?)")
                    index += If(numberMatch.Success, numberMatch.Length, 1)
                ElseIf Char.IsLetterOrDigit(text(index)) OrElse
                       ("_@$#".Contains(text(index)) AndAlso Not (text(index) = "#"c AndAlso index + 1 < text.Length AndAlso text(index + 1) = ">"c)) Then
                    word = True
                    index += 1
                    While index < text.Length AndAlso (Char.IsLetterOrDigit(text(index)) OrElse
                          ("_@$#".Contains(text(index)) AndAlso Not (text(index) = "#"c AndAlso index + 1 < text.Length AndAlso text(index + 1) = ">"c)))
                        index += 1
                    End While
                Else
                    ' Three-character operators are tried before two-character ones, then a single
                    ' character is taken. These Contains checks compare exactly rather than under
                    ' Option Compare Text.
                    index += 1
                    If start + 2 < text.Length AndAlso {"->>", "#>>", "!~*", "<=>"}.Contains(text.Substring(start, 3)) Then
                        index += 2
                    ElseIf index < text.Length AndAlso {"<=", ">=", "<>", "!=", "||", "::", ":=", "->", "#>"}.Contains(text.Substring(start, 2)) Then
                        index += 1
                    End If
                End If
            End If
            ' An N, E, X or B word directly touching a following quoted literal absorbs it:
            ' "N'abc'" becomes one non-word token. A space between them prevents the merge.
            If result.Count > 0 AndAlso text(start) = "'"c Then
                Dim previous = result(result.Count - 1)
                If previous.Offset + previous.Text.Length = start AndAlso previous.IsWord AndAlso
                   {"N", "E", "X", "B"}.Contains(previous.Text, StringComparer.OrdinalIgnoreCase) Then
                    previous.Text &= text.Substring(start, index - start)
                    previous.IsWord = False
                    Continue While
                End If
            End If
            result.Add(New Token With {
                .Text = text.Substring(start, index - start),
                .Offset = start,
                .IsWord = word,
                .IsComment = comment
            })
        End While
        Return result
    End Function

    ''' <summary>
    ''' Token texts are compared ordinally, so only whitespace differences are ignored. Keyword case
    ''' and comment changes count as differences, and an empty original is never equivalent.
    ''' </summary>
    Friend Shared Function FormattingEquivalent(originalSql As String, proposedSql As String) As Boolean
        Dim originalTokens = Tokens(originalSql)
        Dim proposedTokens = Tokens(proposedSql)
        Return originalTokens.Count > 0 AndAlso
               originalTokens.Count = proposedTokens.Count AndAlso
               originalTokens.Zip(proposedTokens, Function(a, b) String.Equals(a.Text, b.Text, StringComparison.Ordinal)).All(Function(equal) equal)
    End Function

    Friend Shared Function Signature(sql As String) As String
        ' Joining with LF keeps token boundaries in the hash, so "a b" and "ab" sign differently
        ' while SQL differing only in whitespace signs the same.
        Dim payload = String.Join(vbLf, Tokens(sql).Select(Function(token) token.Text))
        Return Net48.ToHexString(Net48.HashData(Encoding.UTF8.GetBytes(payload)))
    End Function

    ''' <summary>
    ''' Only a failure reported by the database qualifies; local advisory results never trigger
    ''' automatic repair.
    ''' </summary>
    Friend Shared Function CanAutomaticallyRepair(validation As ReportBuilderTypeValidationResult) As Boolean
        Return validation IsNot Nothing AndAlso
               validation.Provenance = ReportBuilderValidationProvenance.Database AndAlso
               validation.Outcome = ReportBuilderTypeValidationOutcome.Failed
    End Function

    Friend Shared Sub Record(chatId As String, boundary As String, sql As String, Optional responseId As String = "", Optional source As String = "model", Optional provenance As ReportBuilderValidationProvenance = ReportBuilderValidationProvenance.LocalAdvisory)
        ' A blank chat id skips both origin tracking and logging.
        If String.IsNullOrWhiteSpace(chatId) Then Return
        If Not String.IsNullOrWhiteSpace(responseId) Then
            ' A call with a response id always replaces the chat's origin, even if the SQL is
            ' unchanged.
            Origins(chatId) = New ModelOrigin With {.Sql = sql, .ResponseId = responseId}
        Else
            Dim existing As ModelOrigin = Nothing
            ' Without an id, the stored id is inherited only for formatting-equivalent SQL;
            ' otherwise the event is logged with a blank id. The stored origin is not updated on
            ' this path.
            If Origins.TryGetValue(chatId, existing) AndAlso FormattingEquivalent(existing.Sql, sql) Then
                responseId = existing.ResponseId
            End If
        End If
        BridgitChatLogger.LogEvent(chatId,
                                   "reportbuilder.sql_authority",
                                   New With {
                                       .boundary = boundary,
                                       .provenance = provenance.ToString(),
                                       .source = source,
                                       .response_id = responseId,
                                       .sha256 = Signature(sql)
                                   },
                                   "",
                                   "")
    End Sub
End Class
