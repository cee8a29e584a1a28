using System.Text;
using System.Text.Json;

namespace AutoScheduler.Models.Scheduler
{
    /// <summary>
    /// Writes custom field values in UTF-8 JSON format. Reads transparently handle
    /// both the JSON encoding and the legacy binary encoding
    /// (see SchedulerCustomFieldReader.TryReadLegacyBinary).
    /// </summary>
    public static class SchedulerCustomFieldWriter
    {
        /// <summary>
        /// Serializes any value to UTF-8 JSON bytes suitable for a varbinary / variant column.
        /// A null value is written as the JSON literal "null" — callers that want SQL NULL
        /// should branch before calling this method.
        /// </summary>
        public static byte[] WriteCustomField<T>(T value)
        {
            // Values go through System.Text.Json with default options, so property names keep
            // their C# casing. The reader matches names without regard to case, so this still
            // round-trips.
            var json = JsonSerializer.Serialize(value);
            // No BOM is written, so the reader's UTF-8 decode sees the JSON text exactly.
            return Encoding.UTF8.GetBytes(json);
        }
    }
}
