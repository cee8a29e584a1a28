''' <summary>
''' Static helpers that tidy SQL text. NormalizeEditorSqlText unifies line breaks and trims the
''' text. It then hands the text to NormalizeBracketQualifiedDotSpacing, which splits it at quote
''' characters and applies the segment regex only outside string literals and quoted identifiers.
''' </summary>
Friend NotInheritable Class AdvancedQuerySqlNormalizer
    Private Sub New()
    End Sub

    Friend Shared Function NormalizeSavedSqlCharacters(sql As String) As String
        ' ChrW(27) is the ESC control character, and Nothing becomes an empty string.
        Return If(sql, String.Empty).Replace(ChrW(27), " "c)
    End Function

    Friend Shared Function DescribeNonbreakingSpaces(sql As String) As String
        Dim nbspCount As Integer = 0
        Dim narrowNbspCount As Integer = 0
        Dim figureSpaceCount As Integer = 0

        For Each ch In If(sql, String.Empty)
            Select Case AscW(ch)
                Case &HA0
                    nbspCount += 1
                Case &H202F
                    narrowNbspCount += 1
                Case &H2007
                    figureSpaceCount += 1
            End Select
        Next

        Dim details As New List(Of String)()
        If nbspCount > 0 Then details.Add("U+00A0=" & nbspCount.ToString(Globalization.CultureInfo.InvariantCulture))
        If narrowNbspCount > 0 Then details.Add("U+202F=" & narrowNbspCount.ToString(Globalization.CultureInfo.InvariantCulture))
        If figureSpaceCount > 0 Then details.Add("U+2007=" & figureSpaceCount.ToString(Globalization.CultureInfo.InvariantCulture))

        ' Lists only nonzero counts, in fixed order, for example "U+00A0=2, U+2007=1"; text with
        ' none of these characters gives an empty string.
        Return String.Join(", ", details)
    End Function

    Friend Shared Function NormalizeEditorSqlText(sql As String) As String
        ' Line breaks become LF before trimming, so "a" CRLF "b" CR trims to "a" LF "b" and is
        ' returned as "a" CRLF "b".
        Dim normalized = If(sql, String.Empty).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return String.Empty

        normalized = NormalizeBracketQualifiedDotSpacing(normalized)
        Return normalized.Replace(vbLf, vbCrLf)
    End Function

    Friend Shared Function NormalizeBracketQualifiedDotSpacing(sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return String.Empty

        Dim outputBuilder As New System.Text.StringBuilder(sql.Length)
        Dim segmentBuilder As New System.Text.StringBuilder()
        Dim inSingleQuote As Boolean = False
        Dim inDoubleQuote As Boolean = False

        ' Sends pending unquoted text through the regex. It runs before each opening quote and
        ' once at the end, so the output keeps the input order.
        Dim flushSegment As Action = Sub()
                                         If segmentBuilder.Length = 0 Then Return
                                         outputBuilder.Append(NormalizeBracketQualifiedDotSpacingSegment(segmentBuilder.ToString()))
                                         segmentBuilder.Clear()
                                     End Sub

        Dim index = 0
        While index < sql.Length
            Dim current = sql(index)

            If inSingleQuote Then
                outputBuilder.Append(current)
                If current = "'"c Then
                    ' A doubled quote is an escaped quote, so 'it''s' stays one literal and is
                    ' copied verbatim.
                    If index + 1 < sql.Length AndAlso sql(index + 1) = "'"c Then
                        outputBuilder.Append("'"c)
                        index += 2
                        Continue While
                    End If
                    inSingleQuote = False
                End If
                index += 1
                Continue While
            End If

            If inDoubleQuote Then
                outputBuilder.Append(current)
                ' Double-quoted text has no escape handling, so the next double quote closes it.
                If current = """"c Then inDoubleQuote = False
                index += 1
                Continue While
            End If

            If current = "'"c Then
                flushSegment()
                outputBuilder.Append(current)
                inSingleQuote = True
                index += 1
                Continue While
            End If

            If current = """"c Then
                flushSegment()
                outputBuilder.Append(current)
                inDoubleQuote = True
                index += 1
                Continue While
            End If

            segmentBuilder.Append(current)
            index += 1
        End While

        ' After an unterminated quote everything has already been copied verbatim, so this flush
        ' has nothing to emit.
        flushSegment()
        Return outputBuilder.ToString()
    End Function

    Friend Shared Function NormalizeBracketQualifiedDotSpacingSegment(segment As String) As String
        ' Removes whitespace around a dot between two bracketed names, so "[dbo] . [Orders]"
        ' becomes "[dbo].[Orders]". The lookahead leaves the right name unconsumed, so "[a] . [b]
        ' . [c]" is fixed in one pass. Names containing ] or a line break never match.
        Return Text.RegularExpressions.Regex.Replace(
            If(segment, String.Empty),
            "(?<left>\[[^\]\r\n]+\])\s*\.\s*(?=\[[^\]\r\n]+\])",
            "${left}.")
    End Function

End Class
