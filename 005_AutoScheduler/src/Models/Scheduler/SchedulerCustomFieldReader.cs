using System;
using System.Collections.Generic;
using System.Formats.Nrbf;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.Json;

namespace AutoScheduler.Models.Scheduler
{
    /// <summary>
    /// Reads custom field values that arrive as varbinary / UTF-8 JSON.
    ///
    /// Supported wire formats (decoded in this order):
    ///   1. UTF-8 JSON (preferred — output of SchedulerCustomFieldWriter).
    ///   2. Raw UTF-8 scalar string ("true", "false", "2026-05-11T...", "sernum").
    ///   3. Legacy binary (NRBF / BinaryFormatter wire format) payloads. These are
    ///      parsed with NrbfDecoder, which reads the records without
    ///      instantiating any types, so only primitive shapes are extracted.
    ///   4. Return null / default(T) on any unrecognized payload — never throw.
    ///
    /// The reader is intentionally tolerant: any decode failure should leave
    /// the destination column at its default rather than rolling back the
    /// surrounding transaction.
    /// </summary>
    public static class SchedulerCustomFieldReader
    {
        /// <summary>
        /// Returns true when the byte array carries an NRBF payload header
        /// (i.e. it is the legacy BinaryFormatter wire format).
        ///
        /// Kept public so callers can branch without duplicating the decoder logic.
        /// </summary>
        public static bool IsLegacyBinaryPayload(byte[] value)
        {
            if (value == null || value.Length == 0) return false;
            return LooksLikeLegacyBinary(value);
        }

        /// <summary>
        /// Reads a custom field that may have been delivered either as a typed C# value
        /// (varbinary arrives as byte[]; here the caller passes the raw object)
        /// or as a UTF-8 JSON string.
        ///
        /// Decoder dispatch order:
        ///   1. Byte-array-like values — handled by the byte[] overload.
        ///   2. JsonElement / already-typed value / string (JSON, then raw text).
        ///   3. Otherwise a JSON round-trip of the object.
        /// </summary>
        public static T ReadCustomField<T>(object value)
        {
            // DBNull is checked here so a database NULL returns default(T) and never reaches the
            // JSON round-trip, where it would not deserialize into T.
            if (value == null || value == DBNull.Value) return default;

            try
            {
                // Byte[]-shaped inputs may arrive as byte[], an IEnumerable<byte>,
                // or an Array typed as object. Coerce to byte[] before dispatch.
                var asBytes = TryCoerceToByteArray(value);
                // Byte-like values are passed on to the byte[] overload, so both entry points
                // decode with the same JSON, then scalar, then legacy binary order.
                if (asBytes != null) return ReadCustomField<T>(asBytes);

                if (value is JsonElement element) return TryReadJson<T>(element.GetRawText());
                // This check comes after the JsonElement check, so when T is JsonElement a
                // JsonElement is still turned into T through its raw text.
                if (value is T typed) return typed;
                if (value is string text)
                {
                    var json = TryReadJson<T>(text);
                    // A successful deserialize that yields null (for example the literal "null")
                    // also falls through to the scalar path. For T = string, text that is not JSON
                    // is returned as it stands. A value-type default also goes on to the scalar path.
                    if (json != null && !EqualityComparer<T>.Default.Equals(json, default)) return json;

                    // Scalar fallback: string column contains raw text (no JSON wrapping)
                    var scalar = TryReadScalar<T>(text);
                    if (scalar != null) return scalar;
                }

                // Strings that fit neither JSON nor a scalar also end here, and they are
                // serialized as a JSON string and read back as T.
                return TryConvertObject<T>(value);
            }
            catch { }

            return default;
        }

        /// <summary>
        /// Reads a custom field from a UTF-8 JSON byte array. Falls back to legacy
        /// binary decoding when the byte array carries an NRBF payload header.
        /// </summary>
        public static T ReadCustomField<T>(byte[] value)
        {
            if (value == null || value.Length == 0) return default;

            try
            {
                // Preferred path: UTF-8 JSON (output of SchedulerCustomFieldWriter or manually injected rows).
                var text = TryGetUtf8String(value);
                // Invalid UTF-8 does not throw, because the decoder puts replacement characters in
                // its place. Binary payloads therefore usually give non-blank text, and the legacy
                // path runs only when JSON and scalar parsing both return null.
                if (!string.IsNullOrWhiteSpace(text))
                {
                    var json = TryReadJson<T>(text);
                    // For a value type T, default(T) is never null, so a JSON parse failure cannot
                    // be told apart from a real zero or false. In that case the scalar and legacy
                    // paths are tried before the default is returned.
                    if (json != null && !EqualityComparer<T>.Default.Equals(json, default)) return json;

                    // Scalar fallback: column contains raw text without JSON wrapping (e.g. 'sernum', 'true')
                    var scalar = TryReadScalar<T>(text);
                    // Text decoded from a legacy binary payload is returned only when the legacy
                    // decoder reads nothing from it.
                    if (scalar != null && !LooksLikeLegacyBinary(value)) return scalar;
                    if (scalar != null)
                    {
                        var legacyValue = TryReadLegacyBinary<T>(value);
                        return legacyValue != null ? legacyValue : scalar;
                    }
                }

                // Continuation path: BinaryFormatter binary payload from historical rows.
                if (LooksLikeLegacyBinary(value))
                {
                    var legacy = TryReadLegacyBinary<T>(value);
                    if (legacy != null) return legacy;
                }
            }
            catch { }

            return default;
        }

        /// <summary>
        /// Convenience string reader for single-value string fields.
        /// </summary>
        public static string ReadString(byte[] value)
        {
            var typed = ReadCustomField<string>(value);
            // Blank strings are treated as missing, so whitespace-only JSON such as "  " drops
            // through to the raw decode below.
            if (!string.IsNullOrWhiteSpace(typed)) return typed;

            // Last-ditch fallback: best-effort UTF-8 decode with trailing nulls trimmed.
            try { return value == null ? null : Encoding.UTF8.GetString(value).TrimEnd('\0'); }
            catch { return null; }
        }

        public static string ReadString(object value)
        {
            var typed = ReadCustomField<string>(value);
            if (!string.IsNullOrWhiteSpace(typed)) return typed;

            // This can return the type name for objects that do not override ToString, such as a
            // List<string>.
            try { return value?.ToString(); }
            catch { return null; }
        }

        public static DateTime? ReadDateTime(byte[] value)
        {
            var typed = ReadCustomField<DateTime?>(value);
            if (typed.HasValue) return typed;

            var text = ReadString(value);
            // The invariant round-trip parse is tried first so ISO 8601 text keeps its Kind. The
            // current-culture parse is only a fallback for locale-formatted dates.
            if (DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out var parsed)) return parsed;
            if (DateTime.TryParse(text, out parsed)) return parsed;
            return null;
        }

        public static DateTime? ReadDateTime(object value)
        {
            if (value == null || value == DBNull.Value) return null;

            // Byte-array-like values round-trip through the byte[] reader.
            var asBytes = TryCoerceToByteArray(value);
            // Byte-like input goes to the byte[] overload so its last-ditch parse uses the raw
            // UTF-8 decode instead of the object's ToString.
            if (asBytes != null) return ReadDateTime(asBytes);

            var typed = ReadCustomField<DateTime?>(value);
            if (typed.HasValue) return typed;

            var text = ReadString(value);
            if (DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out var parsed)) return parsed;
            if (DateTime.TryParse(text, out parsed)) return parsed;
            return null;
        }

        /// <summary>
        /// Raw UTF-8 string decode with trailing nulls trimmed. Returns null if decoding fails.
        /// </summary>
        private static string TryGetUtf8String(byte[] value)
        {
            // NUL padding from fixed-width binary columns is trimmed so "true\0\0" still parses as
            // a scalar.
            try { return Encoding.UTF8.GetString(value).TrimEnd('\0'); }
            catch { return null; }
        }

        private static T TryReadJson<T>(string text)
        {
            try
            {
                // A new options instance is made on every call. Property names match without
                // regard to case, so { "Name": ... } and { "name": ... } bind to the same member.
                return JsonSerializer.Deserialize<T>(text, new JsonSerializerOptions
                {
                    PropertyNameCaseInsensitive = true,
                });
            }
            catch { return default; }
        }

        /// <summary>
        /// Converts a scalar string to T. Handles cases where the column
        /// contains raw text (e.g. <c>'true'</c>) without JSON or binary encoding.
        /// </summary>
        private static T TryReadScalar<T>(string text)
        {
            try
            {
                object converted = null;
                var t = typeof(T);
                var underlying = Nullable.GetUnderlyingType(t);

                if (t == typeof(string))
                {
                    converted = text;
                }
                else if (t == typeof(DateTime) || underlying == typeof(DateTime))
                {
                    if (DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out var dt) ||
                        DateTime.TryParse(text, out dt))
                        converted = dt;
                }
                else if (t == typeof(bool) || underlying == typeof(bool))
                {
                    if (bool.TryParse(text, out var b)) converted = b;
                }
                else if (t == typeof(int) || underlying == typeof(int))
                {
                    if (int.TryParse(text, out var i)) converted = i;
                }

                // Only string, DateTime, bool and int, plus their nullable forms, are converted.
                // Every other T gets default. The int parse uses the current culture.
                return converted != null ? (T)converted : default;
            }
            catch { return default; }
        }

        private static T TryConvertObject<T>(object value)
        {
            try
            {
                var t = typeof(T);
                if (t == typeof(List<string>))
                {
                    if (value is IEnumerable<string> stringEnumerable)
                        return (T)(object)stringEnumerable.Where(s => !string.IsNullOrWhiteSpace(s)).ToList();
                }

                if (t == typeof(List<DateTime>))
                {
                    if (value is IEnumerable<DateTime> dateEnumerable)
                        return (T)(object)dateEnumerable.ToList();
                    if (value is IEnumerable<string> stringEnumerable)
                    {
                        var parsed = new List<DateTime>();
                        foreach (var text in stringEnumerable)
                            if (DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out var dt) ||
                                DateTime.TryParse(text, out dt))
                                parsed.Add(dt);
                        // If no string parses, this falls through to the JSON round-trip instead
                        // of returning an empty list.
                        if (parsed.Count > 0) return (T)(object)parsed;
                    }
                }

                // This is the general path for every other object, and it costs one serialize and
                // one deserialize.
                var json = JsonSerializer.Serialize(value);
                return TryReadJson<T>(json);
            }
            catch { return default; }
        }

        /// <summary>
        /// Best-effort coercion of a value into a byte[]. Returns null if the value is not
        /// byte-array-like (string, JsonElement, List&lt;string&gt;, etc.).
        ///
        /// Covers:
        ///   1. A plain byte[].
        ///   2. Any IEnumerable&lt;byte&gt;.
        ///   3. Any other Array whose elements all convert to byte.
        /// </summary>
        private static byte[] TryCoerceToByteArray(object value)
        {
            try
            {
                if (value is byte[] direct) return direct;

                // Strings are not IEnumerable<byte>, so text is never taken as bytes here.
                if (value is IEnumerable<byte> seq) return seq.ToArray();

                if (value is Array arr)
                {
                    var bytes = new byte[arr.Length];
                    for (int i = 0; i < arr.Length; i++)
                    {
                        var element = arr.GetValue(i);
                        // One null element rejects the whole array, so the value is not treated as
                        // bytes at all.
                        if (element == null) return null;
                        // Any element outside 0–255, or one that cannot be converted, throws and
                        // is caught, so the array counts as not byte-like. For example, int[] { 1,
                        // 300 } returns null.
                        bytes[i] = Convert.ToByte(element, CultureInfo.InvariantCulture);
                    }
                    return bytes;
                }
            }
            catch { }
            return null;
        }

        /// <summary>
        /// Detects the NRBF payload header used by legacy binary rows.
        /// </summary>
        private static bool LooksLikeLegacyBinary(byte[] value)
        {
            // Only the header is checked here; a payload can pass this and still fail a full
            // Decode.
            try { return NrbfDecoder.StartsWithPayloadHeader(value); }
            catch { return false; }
        }

        /// <summary>
        /// Best-effort decode of legacy BinaryFormatter payloads using NrbfDecoder.
        /// The decoder parses the wire format without instantiating types, so we
        /// extract the few primitive shapes the reader expects: a single string,
        /// a List&lt;string&gt;, a List&lt;DateTime&gt;, or a single DateTime.
        /// Any other payload returns default(T) so the caller can fall back to
        /// its own default rather than throw.
        /// </summary>
        private static T TryReadLegacyBinary<T>(byte[] value)
        {
            try
            {
                using var stream = new System.IO.MemoryStream(value);

                // The stream is disposed by both the decoder (leaveOpen false) and the using
                // declaration. Disposing a MemoryStream twice does no harm.
                var record = NrbfDecoder.Decode(
                    stream,
                    options: null,
                    leaveOpen: false);

                var t = typeof(T);
                var underlying = Nullable.GetUnderlyingType(t);

                // List<string> requested: extract a string payload from any
                // collection-shaped record.
                if (t == typeof(List<string>))
                {
                    var stringList = ExtractLegacyStringList(record);
                    if (stringList != null) return (T)(object)stringList;
                }

                // List<DateTime> requested.
                if (t == typeof(List<DateTime>))
                {
                    var dtList = ExtractLegacyDateTimeList(record);
                    if (dtList != null) return (T)(object)dtList;
                }

                // string scalar requested.
                if (t == typeof(string))
                {
                    var s = ExtractLegacyString(record);
                    if (s != null) return (T)(object)s;
                }

                // DateTime scalar requested.
                if (t == typeof(DateTime) || underlying == typeof(DateTime))
                {
                    var d = ExtractLegacyDateTime(record);
                    if (d.HasValue) return (T)(object)d.Value;
                }
            }
            catch { }

            return default;
        }

        /// <summary>
        /// Extracts a list of strings from any record shape holding string data.
        /// </summary>
        private static List<string> ExtractLegacyStringList(SerializationRecord root)
        {
            try
            {
                if (root is SZArrayRecord<string> szString)
                    return szString.GetArray(allowNulls: true)
                        .Where(s => !string.IsNullOrWhiteSpace(s))
                        .ToList();

                if (root is ArrayRecord arr)
                {
                    // A multi-dimensional or non-string array throws here, and the outer catch
                    // then returns null.
                    var maybeStringArray = arr.GetArray(typeof(string[]), allowNulls: true);
                    if (maybeStringArray is string[] ss)
                        return ss.Where(s => !string.IsNullOrWhiteSpace(s)).ToList();
                }

                if (root is ClassRecord cr)
                {
                    // Many nested shapes — try each known member.
                    foreach (var member in cr.MemberNames ?? Array.Empty<string>())
                    {
                        try
                        {
                            var memberVal = cr.GetArrayRecord(member);
                            if (memberVal is SZArrayRecord<string> sz)
                                return sz.GetArray(allowNulls: true)
                                    .Where(s => !string.IsNullOrWhiteSpace(s))
                                    .ToList();

                            var maybeArr = memberVal.GetArray(typeof(string[]), allowNulls: true);
                            if (maybeArr is string[] strs)
                                return strs.Where(s => !string.IsNullOrWhiteSpace(s)).ToList();
                        }
                        catch { /* member is not an array; try the next */ }
                    }
                }
            }
            catch { }

            return null;
        }

        /// <summary>
        /// Extracts a list of DateTimes from any record shape holding dates.
        /// </summary>
        private static List<DateTime> ExtractLegacyDateTimeList(SerializationRecord root)
        {
            try
            {
                if (root is SZArrayRecord<DateTime> szDate)
                    return szDate.GetArray(allowNulls: true).ToList();

                if (root is ArrayRecord arr)
                {
                    var maybeDateArray = arr.GetArray(typeof(DateTime[]), allowNulls: true);
                    // Nullable entries are not filtered here, unlike the string list.
                    if (maybeDateArray is DateTime[] dd) return dd.ToList();
                }

                if (root is ClassRecord cr)
                {
                    foreach (var member in cr.MemberNames ?? Array.Empty<string>())
                    {
                        try
                        {
                            var memberVal = cr.GetArrayRecord(member);

                            if (memberVal is SZArrayRecord<DateTime> sz)
                                return sz.GetArray(allowNulls: true).ToList();

                            var maybeArr = memberVal.GetArray(typeof(DateTime[]), allowNulls: true);
                            if (maybeArr is DateTime[] dds) return dds.ToList();
                            if (maybeArr is string[] strs)
                            {
                                // Mixed-type array fallback: reconstruct DateTimes from ISO strings.
                                var parsed = new List<DateTime>();
                                foreach (var text in strs)
                                    if (DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out var dt) ||
                                        DateTime.TryParse(text, out dt))
                                        parsed.Add(dt);
                                // If no string in the array parses, the next member is tried
                                // instead of returning an empty list.
                                if (parsed.Count > 0) return parsed;
                            }
                        }
                        catch { }
                    }
                }
            }
            catch { }

            return null;
        }

        private static string ExtractLegacyString(SerializationRecord root)
        {
            try
            {
                // Single-value String records.
                if (root is PrimitiveTypeRecord<string> single) return single.Value;

                if (root is ClassRecord cr)
                {
                    foreach (var member in cr.MemberNames ?? Array.Empty<string>())
                    {
                        // The first member that reads as a string is returned, even if its value
                        // is null.
                        try { return cr.GetString(member); }
                        catch { }
                    }
                }
            }
            catch { }

            return null;
        }

        private static DateTime? ExtractLegacyDateTime(SerializationRecord root)
        {
            try
            {
                if (root is PrimitiveTypeRecord<DateTime> dt) return dt.Value;

                if (root is ClassRecord cr)
                {
                    foreach (var member in cr.MemberNames ?? Array.Empty<string>())
                    {
                        // GetDateTime can throw on members that are not DateTime
                        // primitives. Catch per member so the next declared member
                        // still has a chance.
                        try { return cr.GetDateTime(member); }
                        catch { }
                        // A member that is not a DateTime is read as a string and parsed, for
                        // example a member holding "2024-01-02T03:04:05Z".
                        try
                        {
                            var raw = cr.GetString(member);
                            if (DateTime.TryParse(raw, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out var parsed) ||
                                DateTime.TryParse(raw, out parsed))
                                return parsed;
                        }
                        catch { }
                    }
                }
            }
            catch { }

            return null;
        }
    }
}
