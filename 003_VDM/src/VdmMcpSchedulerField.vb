' Maps one scheduler setting between its stored text in a list of records and a typed JSON-facing
' value. Read fetches the record text through VdmMcpSchedulerDocument.Value, optionally picks one
' "||"-separated field, and decodes it. Write validates JSON input, encodes it into the native
' text form, splices it back into the field list and stores it with SetValue. Settings with a
' JsonProperty instead live as one property of a JSON object kept in the record, handled by
' AnalysisObject and WriteAnalysis. Text compare mode makes plain "=" string tests
' case-insensitive, while the explicit ordinal calls stay case-sensitive.
Option Compare Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports ModelContextProtocol

Friend NotInheritable Class VdmMcpSchedulerField
    Friend Scope As String
    Friend Path As String
    Friend Record As String
    Friend Output As String
    Friend Format As String
    ''' <summary>
    ''' Negative means the setting owns the whole record; otherwise it is the position among
    ''' FieldCount "||"-separated fields.
    ''' </summary>
    Friend Index As Integer
    Friend FieldCount As Integer
    Friend ValueType As Type
    Friend DefaultValue As Object
    ''' <summary>
    ''' When set, a Boolean setting may only be written as false.
    ''' </summary>
    Friend DisableOnly As Boolean
    ''' <summary>
    ''' Any non-null reason makes Write throw before touching the records.
    ''' </summary>
    Friend ReadOnlyReason As String
    Friend IgnoredEffectiveValue As Object
    ''' <summary>
    ''' Non-null routes Read and Write to the JSON object stored in Record; JsonDefaults supplies
    ''' the object or property when the record lacks it.
    ''' </summary>
    Friend JsonProperty As String
    Friend JsonDefaults As String

    Friend ReadOnly Property IsMultiline As Boolean
        Get
            ' The suffix test is ordinal, but the equality tests follow Option Compare Text, so
            ' "commandtext" also matches.
            Return Path.EndsWith("MailBody", StringComparison.Ordinal) OrElse
                   Path = "CommandText" OrElse Path = "PowerShellText"
        End Get
    End Property

    Friend ReadOnly Property IsSecret As Boolean
        Get
            Return Path.EndsWith("Password", StringComparison.Ordinal)
        End Get
    End Property

    ''' <summary>
    ''' Types without a case here, such as Color, Encoding and image formats, report "string".
    ''' </summary>
    Friend Function TypeName() As String
        If ValueType Is GetType(Boolean) Then Return "boolean"
        If ValueType Is GetType(Integer) Then Return "integer"
        If ValueType Is GetType(List(Of String)) Then Return "string_array"
        Return If(ValueType.IsEnum, "enum", "string")
    End Function

    ''' <summary>
    ''' Image formats are tested first and always yield the same seven names. Encodings list their
    ''' web names in ordinal order, and a string list yields the four combined-export components.
    ''' Other non-enum types return Nothing.
    ''' </summary>
    Friend Function Choices() As String()
        If IsImageFormat Then Return {"Bmp", "Emf", "Wmf", "Gif", "Jpeg", "Png", "Tiff"}
        If GetType(Text.Encoding).IsAssignableFrom(ValueType) Then _
            Return Text.Encoding.GetEncodings().Select(Function(item) item.Name) _
                .OrderBy(Function(item) item, StringComparer.Ordinal).ToArray()
        If ValueType.IsEnum Then Return [Enum].GetNames(ValueType)
        If ValueType Is GetType(List(Of String)) Then Return {"Details", "Summary", "Pivot", "Chart"}
        Return Nothing
    End Function

    Friend Function Read(records As List(Of String)) As Object
        ' Passwords are never read back, only written.
        If IsSecret Then Return Nothing
        If JsonProperty IsNot Nothing Then
            Try
                ' A damaged record makes AnalysisObject throw McpException, which is caught below,
                ' so Read reports Nothing instead of failing.
                Dim node = AnalysisObject(records)(JsonProperty)
                If node Is Nothing Then node = JsonNode.Parse(JsonDefaults)(JsonProperty)
                Return If(node Is Nothing, Nothing, JsonSerializer.Deserialize(node.ToJsonString(), ValueType))
            Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is InvalidOperationException OrElse
                                         TypeOf ex Is FormatException OrElse TypeOf ex Is McpException
                Return Nothing
            End Try
        End If

        Dim value As String = VdmMcpSchedulerDocument.Value(records, Record)
        If Index >= 0 Then
            Dim fields = value.Split({"||"}, StringSplitOptions.None)
            ' A stored record with a different field count is treated as unreadable. Example:
            ' FieldCount 3, Index 1, stored "a||b||c" gives "b"; stored "a||b" gives Nothing.
            If fields.Length <> FieldCount Then Return Nothing
            value = fields(Index)
        End If
        If ValueType Is GetType(Boolean) Then
            Dim parsed As Boolean
            Return If(Boolean.TryParse(value, parsed), CObj(parsed), Nothing)
        End If
        If ValueType Is GetType(Integer) Then
            Dim parsed As Integer
            Return If(Integer.TryParse(value, Globalization.NumberStyles.Integer,
                                       Globalization.CultureInfo.InvariantCulture, parsed), CObj(parsed), Nothing)
        End If
        If ValueType Is GetType(List(Of String)) Then
            ' The result is a String array, empty for empty text, in stored order.
            Return If(value = "", Array.Empty(Of String)(), value.Split({"||"}, StringSplitOptions.None))
        End If
        If ValueType.IsEnum Then
            Try
                ' Write stores enums as numbers, and Enum.Parse turns numeric text back into the
                ' member name, or the number itself when no member matches. Text that cannot be
                ' parsed is returned as it stands.
                Return [Enum].Parse(ValueType, value).ToString()
            Catch ex As ArgumentException
                Return value
            End Try
        End If
        If GetType(Text.Encoding).IsAssignableFrom(ValueType) Then
            ' Write stores the encoding's display name, so this maps it back to the web name that
            ' Choices lists. A stored web name is also accepted, and an unmatched value is
            ' returned raw.
            Dim match = Text.Encoding.GetEncodings().FirstOrDefault(
                Function(item) String.Equals(item.GetEncoding().EncodingName, value,
                                             StringComparison.OrdinalIgnoreCase) OrElse
                               String.Equals(item.Name, value, StringComparison.OrdinalIgnoreCase))
            Return If(match Is Nothing, value, match.Name)
        End If
        ' Reverses Write's encoding: the "<br///>" marker becomes CRLF in multiline text, and
        ' "PIPE" becomes "|" in separators.
        Return If(IsMultiline, value.Replace("<br///>", vbCrLf),
               If(Path.EndsWith(".Separator", StringComparison.Ordinal),
                  value.Replace("PIPE", "|"), value))
    End Function

    Friend Sub Write(records As List(Of String), input As JsonElement)
        If ReadOnlyReason IsNot Nothing Then Throw New McpException(Path & " is read-only. " & ReadOnlyReason)
        If JsonProperty IsNot Nothing Then
            WriteAnalysis(records, input)
            Return
        End If
        Dim value As String
        If ValueType Is GetType(Boolean) Then
            If input.ValueKind <> JsonValueKind.True AndAlso input.ValueKind <> JsonValueKind.False Then _
                Throw New McpException(Path & " requires a Boolean.")
            ' Only true is rejected here; false is still stored so the option can be switched off.
            If DisableOnly AndAlso input.GetBoolean() Then _
                Throw New McpException("The native scheduler does not export this output/format. " &
                                       "This historical setting can only be disabled.")
            value = input.GetBoolean().ToString()
        ElseIf ValueType Is GetType(Integer) Then
            Dim number As Integer
            ' TryGetInt32 rejects fractions and out-of-range numbers before the -1 to 1000000
            ' range test.
            If input.ValueKind <> JsonValueKind.Number OrElse
               Not input.TryGetInt32(number) OrElse number < -1 OrElse number > 1_000_000 Then _
                Throw New McpException(Path & " requires an integer between -1 and 1000000.")
            value = number.ToString(Globalization.CultureInfo.InvariantCulture)
        ElseIf ValueType Is GetType(List(Of String)) Then
            If input.ValueKind <> JsonValueKind.Array Then Throw New McpException(Path & " requires a string array.")
            ' Non-string items become "", which then fails the Choices check below.
            Dim values = input.EnumerateArray() _
                .[Select](Function(item) If(item.ValueKind = JsonValueKind.String, item.GetString(), "")).ToArray()
            ' At most four distinct names, each one of the listed components.
            If values.Length > 4 OrElse values.Distinct(StringComparer.Ordinal).Count() <> values.Length OrElse
               values.Any(Function(item) Not Choices().Contains(item)) Then _
                Throw New McpException("CombinedExport.Order must contain unique native component names.")
            ' Components left out are appended in their listed order. Example: ["Chart","Details"]
            ' is stored as "Chart||Details||Summary||Pivot".
            value = String.Join("||", values.Concat(Choices().Except(values, StringComparer.Ordinal)))
        Else
            If input.ValueKind <> JsonValueKind.String Then _
                Throw New McpException(Path & " requires a string or a listed enum name.")
            value = input.GetString()
            ' Names must match exactly. A Flags enum also accepts a comma list of listed names
            ' such as "A, B", which Enum.Parse combines below.
            If ValueType.IsEnum AndAlso Not Choices().Contains(value, StringComparer.Ordinal) Then
                If Not ValueType.IsDefined(GetType(FlagsAttribute), False) OrElse
                   Not value.Split(","c).All(Function(item) Choices().Contains(item.Trim(), StringComparer.Ordinal)) _
                    Then Throw New McpException("Use listed enum names for " & Path)
            End If
            ' Runs before the line-break encoding, so only caller text is tested. For multiline
            ' text only the encoded marker is reserved; other text may not contain any "<br/"
            ' prefix.
            If value.Length > 8192 OrElse value.Contains("!!") OrElse value.Contains("||") _
                OrElse value.Contains(If(IsMultiline, "<br///>", "<br/")) OrElse value.Contains(ChrW(0)) Then _
                Throw New McpException("Setting text exceeds native format limits or contains reserved delimiters.")
            If IsMultiline Then
                ' CRLF is replaced first so it becomes a single marker. Example: "a\r\nb" becomes
                ' "a<br///>b", not two markers.
                value = value.Replace(vbCrLf, "<br///>").Replace(vbLf, "<br///>").Replace(vbCr, "<br///>")
            ElseIf value.IndexOfAny(New Char() {Chr(10), Chr(13)}) >= 0 Then
                Throw New McpException("Only message bodies, command text and analysis prompts accept multiline text.")
            End If
            If Path.EndsWith(".Separator", StringComparison.Ordinal) Then
                ' A literal "PIPE" would come back as "|" when read, so it is refused.
                If value.Contains("PIPE") Then _
                    Throw New McpException("The native CSV format reserves PIPE. Supply | for a pipe separator.")
                value = value.Replace("|", "PIPE")
            End If
            If ValueType Is GetType(Drawing.Color) Then
                ' The value is stored without the "#". It passes as a known color name, as "Empty"
                ' (in any case under Text compare), or as exactly eight hex digits, for example
                ' "#FF0000FF" stored as "FF0000FF".
                If value.StartsWith("#", StringComparison.Ordinal) Then value = value.Substring(1)
                Dim namedColor = Drawing.Color.FromName(value)
                Dim argb As UInteger
                If Not namedColor.IsKnownColor AndAlso value <> "Empty" AndAlso
                   (value.Length <> 8 OrElse
                    Not UInteger.TryParse(value, Globalization.NumberStyles.HexNumber,
                                          Globalization.CultureInfo.InvariantCulture, argb)) Then _
                    Throw New McpException("Use a named color or eight-digit ARGB color for " & Path)
            ElseIf IsImageFormat Then
                If Not Choices().Contains(value, StringComparer.Ordinal) Then _
                    Throw New McpException("Use a listed image format for " & Path)
            ElseIf GetType(Text.Encoding).IsAssignableFrom(ValueType) Then
                If Not Choices().Contains(value, StringComparer.Ordinal) Then _
                    Throw New McpException("Use a listed encoding web name for " & Path)
                ' Stores the display name, which Read maps back to the web name.
                value = Text.Encoding.GetEncoding(value).EncodingName
            End If
            If IsSecret Then
                If value.Any(Function(character) character > ChrW(127) OrElse character < ChrW(0)) Then _
                    Throw New McpException("Native export encryption supports ASCII passwords only.")
                ' The machine name is passed as the key argument, so the stored text is tied to
                ' this machine.
                Dim encrypted As String = AES.AES_Encrypt(value, Environment.MachineName, True)
                ' Throwing here skips SetValue, so the earlier stored value stays. An empty
                ' password is stored as whatever the encryption returns.
                If value <> "" AndAlso encrypted = "" Then _
                    Throw New McpException("Native export password encryption failed; the previous setting was retained.")
                value = encrypted
            End If
            ' Enums are stored as their Int64 value, and Flags combinations as the combined
            ' number.
            If ValueType.IsEnum Then _
                value = Convert.ToInt64([Enum].Parse(ValueType, value),
                                        Globalization.CultureInfo.InvariantCulture).
                    ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        If Index >= 0 Then
            Dim fields = VdmMcpSchedulerDocument.Value(records, Record).Split({"||"}, StringSplitOptions.None)
            ' Writing one field into a record of the wrong shape would misplace the other options,
            ' so the write is refused.
            If fields.Length <> FieldCount Then _
                Throw New McpException("This setting uses an older native format. Edit/resave it in VDM; " &
                                       "MCP will not replace other options with guessed defaults.")
            ' Example: Index 2 with new value "x" turns "a||b||c" into "a||b||x".
            fields(Index) = value
            value = String.Join("||", fields)
        End If
        VdmMcpSchedulerDocument.SetValue(records, Record, value)
    End Sub

    ''' <summary>
    ''' An empty record falls back to JsonDefaults. Stored "&lt;br/&gt;" markers are turned back
    ''' into line breaks before parsing. Any parse failure or non-object root becomes an
    ''' McpException, which Read swallows but WriteAnalysis lets propagate, so a damaged record is
    ''' never overwritten.
    ''' </summary>
    Private Function AnalysisObject(records As List(Of String)) As JsonObject
        Dim text As String = VdmMcpSchedulerDocument.Value(records, Record)
        If text = "" Then text = JsonDefaults
        Try
            Dim value = JsonNode.Parse(text.Replace("<br/>", vbCrLf))
            If Not TypeOf value Is JsonObject Then Throw New JsonException()
            Return DirectCast(value, JsonObject)
        Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException
            Throw New McpException("Saved " & Record & " is not a valid native settings object; " &
                                   "repair it before updating analysis settings.")
        End Try
    End Function

    ''' <summary>
    ''' Validates the input by type, then replaces just this property in the stored object, keeping
    ''' every other property.
    ''' </summary>
    Private Sub WriteAnalysis(records As List(Of String), input As JsonElement)
        If ValueType Is GetType(Boolean) Then
            If input.ValueKind <> JsonValueKind.True AndAlso input.ValueKind <> JsonValueKind.False Then _
                Throw New McpException(Path & " requires a Boolean.")
        ElseIf ValueType Is GetType(Integer) Then
            Dim minutes As Integer
            ' Integer analysis settings are minutes in the range 1 to 1440.
            If input.ValueKind <> JsonValueKind.Number OrElse
               Not input.TryGetInt32(minutes) OrElse minutes < 1 OrElse minutes > 1440 Then _
                Throw New McpException(Path & " requires an integer from 1 to 1440 minutes.")
        Else
            ' OrElse stops at the kind test, so GetString is only called on string input.
            If input.ValueKind <> JsonValueKind.String OrElse input.GetString().Length > 32768 OrElse
               input.GetString().Contains(ChrW(0)) Then _
                Throw New McpException(Path & " requires text of at most 32768 characters without null characters.")
        End If
        Dim settings = AnalysisObject(records)
        ' The raw JSON is parsed again so the value is stored exactly as the caller sent it.
        settings(JsonProperty) = JsonNode.Parse(input.GetRawText())
        ' Writes "!" and "<" as JSON unicode escapes, so the stored text cannot form the reserved
        ' "!!" or "<br/" delimiters. It still parses back to the same characters.
        Dim value As String = settings.ToJsonString().Replace("!", "\u0021").Replace("<", "\u003C")
        VdmMcpSchedulerDocument.SetValue(records, Record, value)
    End Sub

    Friend ReadOnly Property IsImageFormat As Boolean
        Get
            ' Both image format types share the same fixed list of seven names in Choices.
            Return ValueType Is GetType(Drawing.Imaging.ImageFormat) _
                OrElse ValueType Is GetType(DevExpress.Drawing.DXImageFormat)
        End Get
    End Property
End Class
