Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Owns SQL text corrections shared by advanced-query execution and the query
''' editor. Keeping the lexical rules here prevents execution from diverging
''' from the text a user reviews and saves.
''' </summary>
Friend NotInheritable Class AdvancedQuerySqlNormalizer

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Replaces the ESC control character with a space. ESC is not a valid SQL
    ''' character.
    ''' </summary>
    Friend Shared Function NormalizeSavedSqlCharacters(sql As String) As String
        ' ESC becomes a space rather than being removed, so the tokens on either side stay
        ' separate.
        Return If(sql, "").Replace(ChrW(27), " ")
    End Function

    ''' <summary>
    ''' Counts non-ASCII spaces (U+00A0, U+202F, U+2007), as pasted from the
    ''' clipboard, and describes them as a comma-separated list. Returns an empty
    ''' string when there are none.
    ''' </summary>
    Friend Shared Function DescribeNonbreakingSpaces(sql As String) As String
        Dim spaceA0 As Integer = 0
        Dim spaceE280AF As Integer = 0
        Dim spaceE28087 As Integer = 0

        ' The counts are reported in a fixed order, e.g. "U+00A0=2, U+2007=1". Other characters
        ' are ignored.
        For Each character In If(sql, "")
            Select Case AscW(character)
                Case &HA0 : spaceA0 += 1
                Case &H202F : spaceE280AF += 1
                Case &H2007 : spaceE28087 += 1
            End Select
        Next

        Dim descriptions As New List(Of String)
        If spaceA0 > 0 Then descriptions.Add("U+00A0=" & spaceA0.ToString(CultureInfo.InvariantCulture))
        If spaceE280AF > 0 Then descriptions.Add("U+202F=" & spaceE280AF.ToString(CultureInfo.InvariantCulture))
        If spaceE28087 > 0 Then descriptions.Add("U+2007=" & spaceE28087.ToString(CultureInfo.InvariantCulture))
        Return String.Join(", ", descriptions)
    End Function

    '---------------------------------------------------------------------------
    ' Unifies line endings, trims the text, tightens bracket-qualified names and
    ' returns the result with CRLF line endings.
    '---------------------------------------------------------------------------
    Friend Shared Function NormalizeEditorSqlText(sql As String) As String

        ' CRLF must be replaced before lone CR; the reverse order would turn each CRLF into two
        ' line breaks.
        Dim normalized As String = If(sql, "") _
            .Replace(ControlChars.CrLf, ControlChars.Lf) _
            .Replace(ControlChars.Cr, ControlChars.Lf) _
            .Trim()

        ' Whitespace-only input gives an empty string.
        If String.IsNullOrWhiteSpace(normalized) Then Return ""

        normalized = NormalizeBracketQualifiedDotSpacing(normalized)
        ' The output always uses CRLF, even when the input used LF only.
        Return normalized.Replace(ControlChars.Lf, ControlChars.CrLf)

    End Function

    ''' <summary>
    ''' Removes only layout whitespace from bracket-identifier qualifiers. Forms
    ''' such as [db] . [schema] . [table] become [db].[schema].[table]; text in
    ''' SQL string literals and double-quoted identifiers remains untouched.
    ''' </summary>
    Friend Shared Function NormalizeBracketQualifiedDotSpacing(sql As String) As String

        If String.IsNullOrWhiteSpace(sql) Then Return ""

        Dim normalized As New StringBuilder(sql.Length)
        Dim outsideSegment As New StringBuilder()
        Dim inString As Boolean = False
        Dim inIdentifier As Boolean = False

        ' Only text outside quotes is passed through the regex. The buffer is flushed before each
        ' quote, so literal and identifier content never reaches it.
        Dim flushOutsideSegment = Sub()
                                      If outsideSegment.Length = 0 Then Exit Sub
                                      normalized.Append(NormalizeBracketQualifiedDotSpacingSegment(outsideSegment.ToString()))
                                      outsideSegment.Clear()
                                  End Sub

        Dim index As Integer = 0
        While index < sql.Length
            Dim current As Char = sql(index)

            ' An unterminated literal makes the rest of the text copy through as it is.
            If inString Then
                normalized.Append(current)
                If current = "'"c Then
                    ' A doubled quote is an escaped quote, so the literal stays open. 'it''s'
                    ' remains one literal.
                    If index + 1 < sql.Length AndAlso sql(index + 1) = "'"c Then
                        normalized.Append("'"c)
                        index += 2
                        Continue While
                    End If
                    inString = False
                End If
                index += 1
                Continue While
            End If

            If inIdentifier Then
                normalized.Append(current)
                ' A doubled "" closes the identifier and the next quote reopens it, so the text
                ' comes out the same.
                If current = """"c Then inIdentifier = False
                index += 1
                Continue While
            End If

            If current = "'"c Then
                flushOutsideSegment()
                normalized.Append(current)
                inString = True
                index += 1
            ElseIf current = """"c Then
                flushOutsideSegment()
                normalized.Append(current)
                inIdentifier = True
                index += 1
            Else
                outsideSegment.Append(current)
                index += 1
            End If
        End While

        flushOutsideSegment()
        Return normalized.ToString()

    End Function

    Friend Shared Function NormalizeBracketQualifiedDotSpacingSegment(segment As String) As String
        ' Whitespace, including line breaks, is removed only around the dot, e.g. "[dbo] .
        ' [Orders]" becomes "[dbo].[Orders]". Names that contain ']' or a line break do not match.
        Return Regex.Replace(
            If(segment, ""),
            "(?<left>\[[^\]\r\n]+\])\s*\.\s*(?=\[[^\]\r\n]+\])",
            "${left}.")
    End Function

End Class
