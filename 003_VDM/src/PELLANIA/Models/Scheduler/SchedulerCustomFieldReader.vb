' Turns stored custom-field values (database cells, byte blobs, JSON elements, strings and arrays)
' into a requested type T, and returns Nothing instead of throwing. The Object overload first
' turns byte-like input into a byte array and hands it to the byte overload. That overload reads
' UTF-8 text as JSON and then as a scalar, and sends only NRBF-headed payloads to the NrbfDecoder
' path, which pulls out strings, dates and lists of either. ReadString and ReadDateTime wrap
' ReadCustomField and add fallbacks: raw UTF-8 text or ToString, then date parsing in invariant
' culture followed by the current culture.
Imports System.Formats.Nrbf
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Json

Namespace PELLANIA.Models.Scheduler
Public NotInheritable Class SchedulerCustomFieldReader

    Public Shared Function ReadCustomField(Of T)(ByVal value As Object) As T
        ' Nothing and DBNull both give default(T), so an Integer target gets 0 and a Date? target
        ' gets Nothing.
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return Nothing
        End If

        Try
            ' Byte arrays, byte sequences and arrays of boxed bytes take the byte path, so they
            ' never reach the direct type check below.
            Dim bytes() As Byte = TryCoerceToByteArray(value)
            If bytes IsNot Nothing Then
                Return ReadCustomField(Of T)(bytes)
            End If

            ' The element's raw text is deserialized as T, and that result is returned even when
            ' it is default, with no scalar or conversion fallback.
            If TypeOf value Is JsonElement Then
                Dim le As JsonElement = CType(value, JsonElement)
                Return TryReadJson(Of T)(le.GetRawText())
            End If

            If TypeOf value Is T Then
                Return DirectCast(value, T)
            End If

            ' Strings try JSON first, so "[""a"",""b""]" becomes a List(Of String). The scalar
            ' parse covers text that JSON rejects: for T = Boolean, "True" fails JSON because JSON
            ' literals are case-sensitive, and then Boolean.TryParse gives True.
            If TypeOf value Is String Then
                Dim s As String = DirectCast(value, String)
                Dim jsonResult As T = TryReadJson(Of T)(s)
                If Not EqualityComparer(Of T).Default.Equals(jsonResult, Nothing) Then
                    Return jsonResult
                End If

                Dim scalarResult As T = TryReadScalar(Of T)(s)
                If scalarResult IsNot Nothing Then
                    Return scalarResult
                End If
            End If

            ' Non-string values that are not already T end here, and so do strings whose JSON
            ' result was default and whose scalar check did not return.
            Return TryConvertObject(Of T)(value)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lets callers test for an NRBF header without decoding; if the header check throws, the
    ''' answer is False.
    ''' </summary>
    Public Shared Function IsLegacyBinaryPayload(ByVal value() As Byte) As Boolean
        Return LooksLikeLegacyBinary(value)
    End Function

    ''' <summary>
    ''' Bytes with an NRBF header go to the legacy decoder; other bytes are read as JSON text, then
    ''' as a scalar.
    ''' </summary>
    Public Shared Function ReadCustomField(Of T)(ByVal value() As Byte) As T
        ' Nothing or a zero-length array gives default(T) before any decoding.
        If value Is Nothing OrElse value.Length = 0 Then
            Return Nothing
        End If

        Try
            ' Trailing NUL characters are trimmed so that zero-padded buffers still parse as JSON
            ' or scalars.
            Dim text As String = TryGetUtf8String(value)
            ' NRBF-headed bytes skip the text path because decoding them as UTF-8 still yields a
            ' non-empty string of binary characters.
            If Not String.IsNullOrWhiteSpace(text) AndAlso Not LooksLikeLegacyBinary(value) Then
                Dim jsonResult As T = TryReadJson(Of T)(text)
                ' A default result counts as failure. For Boolean, JSON "false" equals default and
                ' so falls through to the scalar parse, which ends in the same False.
                If Not EqualityComparer(Of T).Default.Equals(jsonResult, Nothing) Then
                    Return jsonResult
                End If

                Dim scalarResult As T = TryReadScalar(Of T)(text)
                If Not EqualityComparer(Of T).Default.Equals(scalarResult, Nothing) Then
                    Return scalarResult
                End If
            End If

            ' Only NRBF payloads reach the legacy decoder; other bytes that failed both text
            ' parses give default(T).
            If LooksLikeLegacyBinary(value) Then
                Dim legacyResult As T = TryReadLegacyBinary(Of T)(value)
                If legacyResult IsNot Nothing Then
                    Return legacyResult
                End If
            End If
        Catch
        End Try

        Return Nothing
    End Function

    Public Shared Function ReadString(ByVal value() As Byte) As String
        ' For String, JSON text such as a quoted string is unquoted and plain text comes back
        ' unchanged from the scalar step. The fallback below runs only when that result is Nothing
        ' or blank, for example an NRBF payload with no readable string.
        Dim text As String = ReadCustomField(Of String)(value)
        If Not String.IsNullOrWhiteSpace(text) Then
            Return text
        End If

        Try
            If value Is Nothing Then
                Return Nothing
            End If

            ' Decodes the raw bytes whatever their content, so an NRBF blob that
            ' ExtractLegacyString could not read comes back as its UTF-8 characters rather than
            ' Nothing.
            Return Encoding.UTF8.GetString(value).TrimEnd(ChrW(0))
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function ReadString(ByVal value As Object) As String
        Dim text As String = ReadCustomField(Of String)(value)
        If Not String.IsNullOrWhiteSpace(text) Then
            Return text
        End If

        Try
            ' Covers values that do not convert to String through JSON. An Integer 5 serializes to
            ' the JSON number 5, which does not deserialize as String, so ToString supplies "5".
            Return If(value IsNot Nothing, value.ToString(), Nothing)
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function ReadDateTime(ByVal value() As Byte) As Date?
        ' JSON strings in round-trip form deserialize to Date?, and plain text reaches the Date
        ' branch of TryReadScalar through the nullable's underlying type.
        Dim dt As Date? = ReadCustomField(Of Date?)(value)
        If dt.HasValue Then
            Return dt
        End If

        Dim text As String = ReadString(value)
        Dim parsed As Date
        ' Invariant culture with RoundtripKind keeps the Kind set by a trailing Z or offset. The
        ' current-culture parse that follows accepts locally formatted dates.
        If Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, parsed) Then
            Return parsed
        End If

        If Date.TryParse(text, parsed) Then
            Return parsed
        End If

        ' Reached when both parses fail, which includes a Nothing text because TryParse returns
        ' False for it.
        Return Nothing
    End Function

    Public Shared Function ReadDateTime(ByVal value As Object) As Date?
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return Nothing
        End If

        ' Byte-like input is routed to the byte overload so that its text fallback decodes UTF-8
        ' rather than using the array's ToString.
        Dim bytes() As Byte = TryCoerceToByteArray(value)
        If bytes IsNot Nothing Then
            Return ReadDateTime(bytes)
        End If

        Dim dt As Date? = ReadCustomField(Of Date?)(value)
        If dt.HasValue Then
            Return dt
        End If

        ' For other objects ReadString falls back to ToString, so any value whose text form is a
        ' date still parses here.
        Dim text As String = ReadString(value)
        Dim parsed As Date
        If Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, parsed) Then
            Return parsed
        End If

        If Date.TryParse(text, parsed) Then
            Return parsed
        End If

        Return Nothing
    End Function

    Private Shared Function TryGetUtf8String(ByVal value() As Byte) As String
        Try
            Return Encoding.UTF8.GetString(value).TrimEnd(ChrW(0))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds fresh options for each call with case-insensitive property matching; any JSON error
    ''' gives default(T), and the literal null also gives Nothing.
    ''' </summary>
    Private Shared Function TryReadJson(Of T)(ByVal text As String) As T
        Try
            Return JsonSerializer.Deserialize(Of T)(text, New JsonSerializerOptions() With {
                .PropertyNameCaseInsensitive = True
            })
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Handles only String, Date, Boolean and Integer and their nullable forms; any other T gives
    ''' default(T).
    ''' </summary>
    Private Shared Function TryReadScalar(Of T)(ByVal text As String) As T
        Try
            Dim boxed As Object = Nothing
            Dim targetType As Type = GetType(T)
            Dim u As Type = Nullable.GetUnderlyingType(targetType)

            If targetType Is GetType(String) Then
                boxed = text
            ElseIf targetType Is GetType(Date) OrElse u Is GetType(Date) Then
                Dim d As Date
                If Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, d) _
                   OrElse Date.TryParse(text, d) Then
                    boxed = d
                End If
            ElseIf targetType Is GetType(Boolean) OrElse u Is GetType(Boolean) Then
                Dim b As Boolean
                If Boolean.TryParse(text, b) Then boxed = b
            ElseIf targetType Is GetType(Integer) OrElse u Is GetType(Integer) Then
                Dim i As Integer
                If Integer.TryParse(text, i) Then boxed = i
            End If

            ' boxed stays Nothing when the type is unsupported or the parse failed.
            If boxed Is Nothing Then Return Nothing
            ' A boxed Date, Boolean or Integer converts to its nullable form as well, so Date?
            ' receives the parsed value.
            Return CType(boxed, T)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function TryConvertObject(Of T)(ByVal value As Object) As T
        Try
            Dim targetType As Type = GetType(T)

            ' String sequences become a List(Of String) with blank or Nothing entries removed.
            If targetType Is GetType(List(Of String)) AndAlso TypeOf value Is IEnumerable(Of String) Then
                Dim items As IEnumerable(Of String) = CType(value, IEnumerable(Of String))
                Return CType(CObj(items.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).ToList()), T)
            End If

            If targetType Is GetType(List(Of Date)) Then
                If TypeOf value Is IEnumerable(Of Date) Then
                    Return CType(CObj(CType(value, IEnumerable(Of Date)).ToList()), T)
                End If

                ' Entries that do not parse are skipped; if none parse, control falls through to
                ' the JSON round trip below.
                If TypeOf value Is IEnumerable(Of String) Then
                    Dim dates As New List(Of Date)()
                    For Each s As String In CType(value, IEnumerable(Of String))
                        Dim d As Date
                        If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, d) _
                           OrElse Date.TryParse(s, d) Then
                            dates.Add(d)
                        End If
                    Next

                    If dates.Count > 0 Then
                        Return CType(CObj(dates), T)
                    End If
                End If
            End If

            ' The general fallback serializes the object and deserializes the JSON as T, so an
            ' Integer 5 with T = Long gives 5 and objects map onto classes with matching property
            ' names.
            Return TryReadJson(Of T)(JsonSerializer.Serialize(value))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing rather than a partial array when any element is not a Byte.
    ''' </summary>
    Private Shared Function TryCoerceToByteArray(ByVal value As Object) As Byte()
        Try
            If TypeOf value Is Byte() Then
                Return CType(value, Byte())
            End If

            ' Covers sequences such as List(Of Byte) by copying them into a new array.
            If TypeOf value Is IEnumerable(Of Byte) Then
                Return CType(value, IEnumerable(Of Byte)).ToArray()
            End If

            ' Any other array is bytes only when every element is a Byte, such as an Object
            ' array of boxed bytes; a String array holding "1" and "2" or an Integer array
            ' falls through and is read as its values.
            If TypeOf value Is Array Then
                Dim arr As Array = CType(value, Array)
                ' An empty array of any element type produces a zero-length Byte array, which the
                ' byte overload then reads as default(T).
                Dim b(arr.Length - 1) As Byte
                For i As Integer = 0 To arr.Length - 1
                    ' Arrays with more than one dimension make GetValue with a single index throw,
                    ' and the Catch turns that into Nothing.
                    Dim item As Object = arr.GetValue(i)
                    If Not TypeOf item Is Byte Then
                        Return Nothing
                    End If

                    b(i) = Convert.ToByte(item, CultureInfo.InvariantCulture)
                Next

                Return b
            End If
        Catch
        End Try

        Return Nothing
    End Function

    Private Shared Function LooksLikeLegacyBinary(ByVal value() As Byte) As Boolean
        Try
            ' Any exception from the header check is treated as "not legacy".
            Return NrbfDecoder.StartsWithPayloadHeader(value)
        Catch
            Return False
        End Try
    End Function

    Private Shared Function TryReadLegacyBinary(Of T)(ByVal value() As Byte) As T
        Try
            ' The whole payload is decoded into a record graph; a malformed payload throws and
            ' gives default(T).
            Using ms As New MemoryStream(value)
                Dim root As SerializationRecord = NrbfDecoder.Decode(ms)
                Dim targetType As Type = GetType(T)
                Dim u As Type = Nullable.GetUnderlyingType(targetType)

                ' Only List(Of String), List(Of Date), String, Date and Date? are extracted; other
                ' targets and failed extractions give default(T).
                If targetType Is GetType(List(Of String)) Then
                    Dim listResult As List(Of String) = ExtractLegacyStringList(root)
                    If listResult IsNot Nothing Then
                        Return CType(CObj(listResult), T)
                    End If
                End If

                If targetType Is GetType(List(Of Date)) Then
                    Dim listResult As List(Of Date) = ExtractLegacyDateTimeList(root)
                    If listResult IsNot Nothing Then
                        Return CType(CObj(listResult), T)
                    End If
                End If

                If targetType Is GetType(String) Then
                    Dim textResult As String = ExtractLegacyString(root)
                    If textResult IsNot Nothing Then
                        Return CType(CObj(textResult), T)
                    End If
                End If

                If targetType Is GetType(Date) OrElse u Is GetType(Date) Then
                    Dim dtResult As Date? = ExtractLegacyDateTime(root)
                    If dtResult.HasValue Then
                        ' The unwrapped Date is boxed and converted to T, which also fills a Date?
                        ' target.
                        Return CType(CObj(dtResult.Value), T)
                    End If
                End If
            End Using
        Catch
        End Try

        Return Nothing
    End Function

    Private Shared Function ExtractLegacyStringList(ByVal root As SerializationRecord) As List(Of String)
        Try
            ' A single-dimension string array at the root is read with nulls allowed, then blank
            ' entries are dropped.
            Dim szRec As SZArrayRecord(Of String) = TryCast(root, SZArrayRecord(Of String))
            If szRec IsNot Nothing Then
                Return szRec.GetArray(True).Where(Function(s) Not String.IsNullOrWhiteSpace(s)).ToList()
            End If

            ' Other array shapes are read by asking for a String() array; if the elements are not
            ' strings, the cast yields Nothing or the call throws into the outer Catch.
            Dim arr As ArrayRecord = TryCast(root, ArrayRecord)
            If arr IsNot Nothing Then
                Dim items As String() = TryCast(arr.GetArray(GetType(String()), True), String())
                If items IsNot Nothing Then
                    Return items.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).ToList()
                End If
            End If

            ' For an object, the first member that holds a string array wins. Members that are not
            ' arrays throw inside the per-member Try and are skipped.
            Dim cls As ClassRecord = TryCast(root, ClassRecord)
            If cls IsNot Nothing Then
                For Each memberName As String In cls.MemberNames
                    Try
                        Dim rec As ArrayRecord = cls.GetArrayRecord(memberName)
                        Dim szRecord As SZArrayRecord(Of String) = TryCast(rec, SZArrayRecord(Of String))
                        If szRecord IsNot Nothing Then
                            Return szRecord.GetArray(True).Where(Function(s) Not String.IsNullOrWhiteSpace(s)).ToList()
                        End If

                        Dim items As String() = TryCast(rec.GetArray(GetType(String()), True), String())
                        If items IsNot Nothing Then
                            Return items.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).ToList()
                        End If
                    Catch
                    End Try
                Next
            End If
        Catch
        End Try

        Return Nothing
    End Function

    Private Shared Function ExtractLegacyDateTimeList(ByVal root As SerializationRecord) As List(Of Date)
        Try
            ' Matches the string-list extractor, but the elements stay Date and no filtering is
            ' applied.
            Dim szRec As SZArrayRecord(Of Date) = TryCast(root, SZArrayRecord(Of Date))
            If szRec IsNot Nothing Then
                Return szRec.GetArray(True).ToList()
            End If

            Dim arr As ArrayRecord = TryCast(root, ArrayRecord)
            If arr IsNot Nothing Then
                Dim items As Date() = TryCast(arr.GetArray(GetType(Date()), True), Date())
                If items IsNot Nothing Then
                    Return items.ToList()
                End If
            End If

            Dim cls As ClassRecord = TryCast(root, ClassRecord)
            If cls IsNot Nothing Then
                For Each memberName As String In cls.MemberNames
                    Try
                        Dim rec As ArrayRecord = cls.GetArrayRecord(memberName)
                        Dim szRecord As SZArrayRecord(Of Date) = TryCast(rec, SZArrayRecord(Of Date))
                        If szRecord IsNot Nothing Then
                            Return szRecord.GetArray(True).ToList()
                        End If

                        Dim dates() As Date = TryCast(rec.GetArray(GetType(Date()), True), Date())
                        If dates IsNot Nothing Then
                            Return dates.ToList()
                        End If

                        ' A member holding strings is parsed entry by entry; if no entry parses,
                        ' the search moves on to the next member.
                        Dim strings() As String = TryCast(rec.GetArray(GetType(String()), True), String())
                        If strings IsNot Nothing Then
                            Dim parsed As New List(Of Date)()
                            For Each s As String In strings
                                Dim result As Date
                                If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, result) _
                                   OrElse Date.TryParse(s, result) Then
                                    parsed.Add(result)
                                End If
                            Next

                            If parsed.Count > 0 Then
                                Return parsed
                            End If
                        End If
                    Catch
                    End Try
                Next
            End If
        Catch
        End Try

        Return Nothing
    End Function

    Private Shared Function ExtractLegacyString(ByVal root As SerializationRecord) As String
        Try
            ' A bare string at the root is returned directly.
            Dim prim As PrimitiveTypeRecord(Of String) = TryCast(root, PrimitiveTypeRecord(Of String))
            If prim IsNot Nothing Then
                Return prim.Value
            End If

            Dim cls As ClassRecord = TryCast(root, ClassRecord)
            If cls IsNot Nothing Then
                ' Returns the first member whose string read does not throw, so member order
                ' decides which field is used.
                For Each memberName As String In cls.MemberNames
                    Try
                        Return cls.GetString(memberName)
                    Catch
                    End Try
                Next
            End If
        Catch
        End Try

        Return Nothing
    End Function

    Private Shared Function ExtractLegacyDateTime(ByVal root As SerializationRecord) As Date?
        Try
            ' A bare Date at the root is returned directly.
            Dim prim As PrimitiveTypeRecord(Of Date) = TryCast(root, PrimitiveTypeRecord(Of Date))
            If prim IsNot Nothing Then
                Return prim.Value
            End If

            Dim cls As ClassRecord = TryCast(root, ClassRecord)
            If cls IsNot Nothing Then
                For Each memberName As String In cls.MemberNames
                    Try
                        ' Each member is tried first as a typed Date and then as date text before
                        ' moving to the next member.
                        Return cls.GetDateTime(memberName)
                    Catch
                    End Try

                    Try
                        Dim text As String = cls.GetString(memberName)
                        Dim parsed As Date
                        If Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, parsed) _
                           OrElse Date.TryParse(text, parsed) Then
                            Return parsed
                        End If
                    Catch
                    End Try
                Next
            End If
        Catch
        End Try

        Return Nothing
    End Function
End Class
End Namespace
