Option Compare Text

Imports System.IO

''' <summary>
'''   Owns native View-building parameter record syntax.
''' </summary>
Friend NotInheritable Class NativeViewParameterRecords
    ''' <summary>
    '''   Current native parameter record width. New fields must be appended here
    '''   only when every Pas-VW reader and writer path has been migrated together.
    ''' </summary>
    Private Const CurrentFieldCount As Integer = 34
    ''' <summary>
    '''   Zero-based parameter fields that Pas-VW already carries and escapes
    '''   safely. Every other field remains single-line until its own reader
    '''   implementation proves otherwise.
    ''' </summary>
    Private Shared ReadOnly MultilineFields As New HashSet(Of Integer)({
        3,  'DefaultValue
        5,  'DynamicQuery
        26, 'EnabledByExpression
        30, 'QueryOverride_Value
        31, 'QueryOverride_ParameterOverride
        32  'QueryOverride_ParameterOverrideValue
    })
    ''' <summary>
    '''   Client-side properties whose values may contain native line breaks once
    '''   Pas-VW imports them as escaped Atlas values.
    ''' </summary>
    Private Shared ReadOnly MultilineProperties As New HashSet(Of String)({
        "DefaultValue",
        "DynamicQuery",
        "EnabledByExpression",
        "QueryOverride_Value",
        "QueryOverride_ParameterOverride",
        "QueryOverride_ParameterOverrideValue",
        "VariableFilterStatement"
    }, StringComparer.Ordinal)
    Friend Shared ReadOnly SerializedTextPropertyNames As IReadOnlyList(Of String) =
        Array.AsReadOnly({
            "Name",
            "Type",
            "DefaultValue",
            "DynamicQuery",
            "DataType",
            "ObjectIdentifier",
            "Description",
            "SQLStatement",
            "SuppressValue",
            "EnabledByParameter",
            "ParameterValue",
            "DialogType",
            "DateTimePickerType",
            "DateFormat",
            "TimeFormat",
            "DefaultQueryValue",
            "EnabledByExpression",
            "QueryOverride_Value",
            "QueryOverride_ParameterOverride",
            "QueryOverride_ParameterOverrideValue"
        })

    ''' <summary>
    '''   Escapes native multiline text for storage on one parameter record.
    '''   Line-ending differences are normalized before the native marker is used.
    ''' </summary>
    Friend Shared Function EncodeText(ByVal value As String) As String
        ' CRLF has to become LF before lone CRs do, or each pair would produce two markers. For
        ' example, "a\r\nb\rc" becomes "a<br/>b<br/>c". Null is encoded as "".
        Dim normalized As String = If(value, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        Return normalized.Replace(vbLf, "<br/>")
    End Function

    ''' <summary>
    '''   Validates text before it can become a native View text record. Native
    '''   records reserve "!!" for their grammar, while only selected fields have
    '''   Pas-VW's proven multiline reader/writer support.
    ''' </summary>
    Friend Shared Sub ValidateSettingText(ByVal name As String, ByVal value As String)
        ' The lookup is ordinal. A name that is not in MultilineProperties gets the single-line
        ' rules.
        ValidateText(value, MultilineProperties.Contains(name), name)
    End Sub

    ''' <summary>
    '''   Validates a static option's value and description, which are single-line
    '''   fields and may not contain the native list delimiters.
    ''' </summary>
    Friend Shared Sub ValidateListOption(ByVal value As String, ByVal description As String)
        ValidateText(value, False, "Static option value")
        ValidateText(description, False, "Static option description")

        ' Null is treated as empty. This runs after ValidateText has already rejected line breaks
        ' and "!!".
        If If(value, "").Contains(",", StringComparison.Ordinal) OrElse
           If(description, "").Contains(",", StringComparison.Ordinal) OrElse
           If(value, "").Contains("||", StringComparison.Ordinal) OrElse
           If(description, "").Contains("||", StringComparison.Ordinal) Then
            Throw New ArgumentException("Static options cannot contain the native comma or double-pipe list delimiters.")
        End If
    End Sub

    ''' <summary>
    '''   Filter Atlas fields are written from individual values, so the saved
    '''   native multiline marker has no distinct editable meaning there.
    ''' </summary>
    Friend Shared Sub ValidateVariableFilter(ByVal name As String, ByVal statement As String)
        ValidateText(name, False, "Variable filter name")
        ValidateText(statement, True, "Variable filter Statement")
    End Sub

    Private Shared Sub ValidateText(ByVal value As String, ByVal multiline As Boolean, ByVal label As String)
        Dim text As String = If(value, "")

        ' These two checks apply to every field, whether it is multiline or not.
        If text.Contains("!!", StringComparison.Ordinal) OrElse text.IndexOf(ChrW(0)) >= 0 Then
            Throw New ArgumentException(label & " contains a reserved native record delimiter or NUL character.")
        End If

        If Not multiline AndAlso (text.Contains(vbCr, StringComparison.Ordinal) OrElse text.Contains(vbLf, StringComparison.Ordinal)) Then
            Throw New ArgumentException(label & " is a single-line native field; its reader does not support multiline text.")
        End If

        ' EncodeText writes line breaks as this marker, so a typed marker could not be told apart
        ' from an encoded break in stored text.
        If multiline AndAlso text.Contains("<br/>", StringComparison.Ordinal) Then
            Throw New ArgumentException(label & " contains the reserved native multiline marker. Use actual line breaks rather than the saved-file marker.")
        End If
    End Sub

    ''' <summary>
    '''   Normalizes newly introduced native parameter records without assuming
    '''   that a delimiter newline always belongs to the record itself.
    ''' </summary>
    Friend Shared Function Normalize(ByVal lines As IEnumerable(Of String)) As String()
        If lines Is Nothing Then Throw New ArgumentNullException(NameOf(lines))

        Dim sourceLines As String() = lines.ToArray()
        Dim normalized As New List(Of String)(sourceLines.Length)
        Dim oldPasWebMarker As String = Nothing
        Dim index As Integer = 0

        While index < sourceLines.Length
            Dim line As String = sourceLines(index)

            ' Inside a block opened by a "!!Start...!!" line, lines pass through unchanged until
            ' the matching end line. For example, "!!StartFoo!!" sets the marker to "!!EndFoo!!".
            If oldPasWebMarker Is Nothing Then
                Dim beginParts As String() = line.Split(New String() {"!!"}, StringSplitOptions.None)
                If beginParts.Length >= 3 AndAlso beginParts(1).StartsWith("Start", StringComparison.Ordinal) AndAlso beginParts(2) = "" Then
                    oldPasWebMarker = "!!End" & beginParts(1).Substring(5) & "!!"
                End If

                Dim isParameterRecord As Boolean = line.StartsWith("!!Parameter!!", StringComparison.Ordinal)
                Dim isVariableFilterRecord As Boolean = line.StartsWith("!!VariableFilter!!", StringComparison.Ordinal)
                ' beginParts comes from the first line only. A parameter line that already splits
                ' into 36 or more parts is complete and is left alone.
                Dim isNewlyAffectedRecord As Boolean = (isParameterRecord AndAlso beginParts.Length < 36) OrElse isVariableFilterRecord

                If isNewlyAffectedRecord Then
                    Dim record As New List(Of String) From {line}
                    Dim recordIndex As Integer = index + 1

                    ' Any following line that does not start with "!!" counts as a continuation of
                    ' this record.
                    While recordIndex < sourceLines.Length AndAlso Not sourceLines(recordIndex).StartsWith("!!", StringComparison.Ordinal)
                        record.Add(sourceLines(recordIndex))
                        recordIndex += 1
                    End While

                    ' If every continuation line is blank, the break is treated as a record
                    ' delimiter. The blank lines are then emitted as they are, and index is not
                    ' advanced past them.
                    If record.Skip(1).Any(Function(piece) Not String.IsNullOrWhiteSpace(piece)) Then
                        ' Pieces are rejoined with LF, so the record's original CR/LF form is not
                        ' kept.
                        Dim parts As String() = String.Join(vbLf, record).Split(New String() {"!!"}, StringSplitOptions.None)
                        If isVariableFilterRecord Then
                            ' The only accepted layout is "", "VariableFilter", name, statement.
                            ' The name must be non-empty and single-line.
                            If parts.Length <> 4 OrElse
                               parts(2).Length = 0 OrElse
                               parts(2).IndexOfAny(New Char() {ChrW(0), ChrW(13), ChrW(10)}) >= 0 OrElse
                               parts(3).IndexOf(ChrW(0)) >= 0 Then
                                Throw New InvalidDataException("A split native variable-filter record has an unsupported or ambiguous layout. Its saved content was not changed.")
                            End If
                            parts(3) = EncodeText(parts(3))
                        Else
                            ' Migration normalizes existing parameter records by
                            ' appending missing defaults, so the only newly
                            ' affected state is an exact current-width record.
                            ' Legacy or already-wider layouts must fail closed
                            ' instead of gaining an unrelated blank field.
                            If parts.Length <> CurrentFieldCount + 2 OrElse Not HasCurrentLayout(parts) Then
                                Throw New InvalidDataException("A split native parameter record has an unsupported or ambiguous layout. Its saved content was not changed.")
                            End If

                            ' fieldIndex is zero-based over the fields after the record type,
                            ' which is the numbering MultilineFields uses.
                            For fieldIndex As Integer = 0 To CurrentFieldCount - 1
                                Dim value As String = parts(fieldIndex + 2)
                                If value.Contains(vbLf, StringComparison.Ordinal) OrElse value.Contains(vbCr, StringComparison.Ordinal) Then
                                    If Not MultilineFields.Contains(fieldIndex) Then
                                        ' This throws before anything is returned, so the caller
                                        ' never receives a partly normalized array.
                                        Throw New InvalidDataException("A split native parameter record contains a line break in a field without native multiline support. Its saved content was not changed.")
                                    End If

                                    parts(fieldIndex + 2) = EncodeText(value)
                                End If
                            Next
                        End If

                        line = String.Join("!!", parts)
                        ' The loop's increment then lands on recordIndex, which skips the
                        ' continuation lines just merged into this one.
                        index = recordIndex - 1
                    End If
                End If
            ElseIf String.Equals(line, oldPasWebMarker, StringComparison.Ordinal) Then
                oldPasWebMarker = Nothing
            End If

            normalized.Add(line)
            index += 1
        End While

        Return normalized.ToArray()
    End Function

    ''' <summary>
    '''   Rejects parameter records whose identifier, parameter type, data type
    '''   or boolean fields fall outside the migration's supported state space.
    '''   This keeps the newline repair conservative.
    ''' </summary>
    Private Shared Function HasCurrentLayout(ByVal parts As String()) As Boolean
        Dim trailingFields As String() = parts.Skip(2).ToArray()
        ' The identifier must be wrapped in "?" and be at least three characters long, for example
        ' "?x?".
        If trailingFields(0).Length < 3 OrElse Not trailingFields(0).StartsWith("?", StringComparison.Ordinal) OrElse Not trailingFields(0).EndsWith("?", StringComparison.Ordinal) Then Return False
        ' The comparers here are explicitly ordinal, so Option Compare Text does not let "in" or
        ' "string" match.
        If Not {"IN", "IN No Parenthesis", "Combobox", "Date Time Picker", "Value", "Open Dialog"}.Contains(trailingFields(1), StringComparer.Ordinal) Then Return False
        If Not {"None", "String", "DateTime", "Decimal", "Integer"}.Contains(trailingFields(6), StringComparer.Ordinal) Then Return False

        ' These are zero-based field positions. Boolean.TryParse accepts "True" and "False"
        ' case-insensitively.
        For Each fieldIndex As Integer In {2, 11, 12, 13, 16, 24, 25, 27, 28, 29, 33}
            Dim value As Boolean
            If Not Boolean.TryParse(trailingFields(fieldIndex), value) Then Return False
        Next

        Return True
    End Function
End Class
