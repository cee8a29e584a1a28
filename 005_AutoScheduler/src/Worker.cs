/*
 * Runs a hosted background service that wakes on each minute boundary, rereads its options file,
 * reads scheduler appointments from an Appointments table or an XML calendar file, and starts one
 * external runner process when some appointment is due and has neither run nor been marked running
 * for its occurrence. An appointment is due if its stored span overlaps the minute. For a
 * recurring row, its RecurrenceInfo XML is parsed and handed by type to day, month, year or
 * fixed-interval searchers, which share IsOccurrenceAllowed for count and end-date limits. Run
 * state comes from binary custom fields read through SchedulerCustomFieldReader. In SQL mode each
 * check first looks for duplicate recurring rows and, if it finds any, backs up the database and
 * deletes them. About once a day a check also prunes old backups and trims history lists, and
 * every step reads the one shared Settings instance, loaded before the first log line and again
 * before each check.
 */
using Microsoft.Data.SqlClient;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.Diagnostics;
using System.Reflection;
using System.Text;
using System.Xml.Linq;
using AutoScheduler.Models;
using AutoScheduler.Models.Scheduler;
using Microsoft.Extensions.Hosting;
namespace AutoScheduler
{
    public class Worker : BackgroundService
    {
        private readonly ILogger<Worker> _logger;
        private readonly IConfiguration _configuration;
        /// <summary>
        /// Compared with an appointment's Type: 1 marks the recurring pattern row, 3 an occurrence
        /// changed from its pattern and 4 a deleted occurrence. Other values get no special
        /// handling in the check loop and go through the normal window test.
        /// </summary>
        private const int AppointmentTypePattern = 1;
        private const int AppointmentTypeChangedOccurrence = 3;
        private const int AppointmentTypeDeletedOccurrence = 4;
        /// <summary>
        /// Set once by SetProcessID at startup and stamped into every log entry, text file and
        /// event log alike.
        /// </summary>
        private int _processId;
        /// <summary>
        /// Process count taken at the same moment as the process id and never refreshed, so log
        /// entries show the count from service start.
        /// </summary>
        private int _applicationCount;
        /// <summary>
        /// Time after which a check runs daily maintenance. It starts at the first minute boundary,
        /// so the very first check does the maintenance, and each time it fires it moves 24 hours
        /// ahead.
        /// </summary>
        private DateTime _checkClearHistory;
        /// <summary>
        /// One Settings object reused across reloads. LoadSettingsOptions only overwrites the keys
        /// it finds, so a value from an earlier load stays in effect after its line is removed from
        /// the options file.
        /// </summary>
        private readonly Models.Settings _vdmSettings = new();
        private readonly SchedulerModel _schedulerInfo = new();

        public Worker(ILogger<Worker> logger, IConfiguration configuration)
        {
            _logger = logger;
            _configuration = configuration;
        }

        /// <summary>
        /// Settings are loaded before the first WriteLog so that the log folder and logging flags
        /// come from the options file. The loop then sleeps to each minute boundary and runs one
        /// check per minute until the stopping token fires.
        /// </summary>
        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            SetProcessID();
            LoadSettings();
            _schedulerInfo.PELLANIASettings = _vdmSettings;

            WriteLog(_processId, string.Empty, "Scheduler Service Started", false, string.Empty, "Info", 6056);
            var nextMinute = RoundUpToNextMinute(DateTime.Now);
            _checkClearHistory = nextMinute;
            WriteLog(_processId, string.Empty, $"Next Schedule Service Check: {nextMinute}", false, string.Empty, "Info", 6058, _vdmSettings.EnableServiceTimerLogging);

            while (!stoppingToken.IsCancellationRequested)
            {
                // The delay is recomputed on every pass, so a check that takes 20 seconds still
                // lands the next one on a boundary: at 10:15:20 the wait is 40 seconds. A check
                // that overruns a whole minute skips that minute rather than queuing it.
                var delay = RoundUpToNextMinute(DateTime.Now) - DateTime.Now;
                if (delay > TimeSpan.Zero)
                    await Task.Delay(delay, stoppingToken);

                try
                {
                    // Options are reread before every check, so edits to the options file take
                    // effect at the next minute without a restart.
                    LoadSettings();
                    _schedulerInfo.PELLANIASettings = _vdmSettings;
                    await RunSchedulerCheckAsync(stoppingToken);
                }
                catch (OperationCanceledException) when (stoppingToken.IsCancellationRequested)
                {
                    break;
                }
                catch (Exception ex)
                {
                    WriteLog(_processId, string.Empty, $"Error Checking Schedule: {ex.Message}", false, string.Empty, "Error", 6052);
                    try
                    {
                        // When a failure message mentions duplicates, a database backup is taken
                        // before the duplicate rows are deleted. Both calls return at once unless
                        // SQL storage is enabled.
                        if (ex.Message.Contains("Duplicate", StringComparison.OrdinalIgnoreCase))
                        {
                            RunBackup();
                            RunDupeCleanup();
                        }
                    }
                    catch (Exception dupEx)
                    {
                        WriteLog(_processId, string.Empty, "Error clearing duplicates: " + dupEx.Message, false, string.Empty, "Error", 6178);
                    }
                }
            }
        }

        /// <summary>
        /// Logs the stop before handing over to the base class, whose StopAsync signals the token
        /// that ends the ExecuteAsync loop.
        /// </summary>
        public override Task StopAsync(CancellationToken cancellationToken)
        {
            WriteLog(_processId, string.Empty, "Scheduler Service Stopped", false, string.Empty, "Info", 6058);
            return base.StopAsync(cancellationToken);
        }

        /// <summary>
        /// The upper-case key is tried first. A missing, blank or nonexistent path leaves the
        /// current settings as they are, which on the first call means the Settings defaults.
        /// </summary>
        private void LoadSettings()
        {
            var filePath = _configuration["OPTIONS"] ?? _configuration["Options"];
            if (!string.IsNullOrWhiteSpace(filePath) && File.Exists(filePath))
                LoadSettingsOptions(_vdmSettings, filePath);
        }

        /// <summary>
        /// Drops seconds and sub-second ticks, then adds one minute, so an exact boundary still
        /// advances: 10:15:00 and 10:15:59 both give 10:16:00. The result has Unspecified Kind
        /// whatever the input Kind was.
        /// </summary>
        private static DateTime RoundUpToNextMinute(DateTime input)
        {
            var rounded = new DateTime(input.Year, input.Month, input.Day, input.Hour, input.Minute, 0);
            return rounded.AddMinutes(1);
        }

        /// <summary>
        /// In SQL mode the named connection profile is resolved to a connection string on every
        /// call. In file mode the method reads CALENDAR under the service calendar folder and
        /// returns an empty list when that file is absent, so a missing file means nothing is due
        /// rather than an error.
        /// </summary>
        private async Task<List<SchedulerAppointmentRecord>> LoadAppointmentsAsync(CancellationToken cancellationToken)
        {
            if (_vdmSettings.SchedulerUseSQL)
            {
                WriteLog(_processId, string.Empty, "Connecting to Calendar DB: " + _vdmSettings.SchedulerConnection, false, string.Empty, "Info", 6151, _vdmSettings.EnableServiceTimerLogging);
                var conInfo = ReadConInfo(_vdmSettings.SchedulerConnection);
                var connectionString = BuildConnectionString(conInfo);
                return await LoadAppointmentsFromSqlAsync(connectionString, cancellationToken);
            }

            var filePath = Path.Combine(_vdmSettings.ServiceCalendarLocation, "CALENDAR");
            WriteLog(_processId, string.Empty, "Loading Calendar File: " + filePath, false, string.Empty, "Info", 6051, _vdmSettings.EnableServiceTimerLogging);
            if (!File.Exists(filePath))
                return new List<SchedulerAppointmentRecord>();

            return await LoadAppointmentsFromXmlAsync(filePath, cancellationToken);
        }

        /// <summary>
        /// Converts a SqlDataReader column value to byte[].
        /// Handles both VarBinary (native byte[]) and XML columns stored as text strings.
        /// </summary>
        private static byte[] GetBytesOrString(object value)
        {
            if (value == DBNull.Value || value == null)
                return null;
            if (value is byte[] bytes)
                return bytes;
            // XML columns come back as strings - convert to byte[] so the encoding reader works
            if (value is string str)
                return Encoding.UTF8.GetBytes(str);
            // Any other column type, such as a number, becomes its string form and then UTF-8
            // bytes, so callers always get either null or a byte array.
            return Encoding.UTF8.GetBytes(Convert.ToString(value) ?? string.Empty);
        }

        /// <summary>
        /// Reads every Appointments row in one pass. NULL columns become 0, DateTime.MinValue,
        /// false or null, so the window checks need no null tests. A row with a MinValue start and
        /// end fails the plain overlap test and can only match through its recurrence XML.
        /// </summary>
        private async Task<List<SchedulerAppointmentRecord>> LoadAppointmentsFromSqlAsync(string connectionString, CancellationToken cancellationToken)
        {
            var results = new List<SchedulerAppointmentRecord>();
            await using var connection = new SqlConnection(connectionString);
            await connection.OpenAsync(cancellationToken);

            // ResourceIDs and RecurrenceInfo are cast to nvarchar(max) so the reader returns
            // strings whatever their stored type; the recurrence string is later parsed as XML.
            await using var command = new SqlCommand(@"
    SELECT
        UniqueID,
        Type,
        StartDate,
        EndDate,
        AllDay,
        Subject,
        Description,
        Location,
        CAST(ResourceIDs AS nvarchar(max)) AS ResourceIDs,
        CAST(RecurrenceInfo AS nvarchar(max)) AS RecurrenceInfo,
        ReminderInfo,
        DataFieldOne,
        DataFieldTwo,
        DataFieldThree,
        DataFieldFour,
        DataFieldFive,
        DataFieldSix,
        DataFieldSeven
    FROM Appointments", connection);

            await using var reader = await command.ExecuteReaderAsync(cancellationToken);
            while (await reader.ReadAsync(cancellationToken))
            {
                results.Add(new SchedulerAppointmentRecord
                {
                    UniqueId = reader["UniqueID"] == DBNull.Value ? 0 : Convert.ToInt32(reader["UniqueID"]),
                    Type = reader["Type"] == DBNull.Value ? 0 : Convert.ToInt32(reader["Type"]),
                    StartDate = reader["StartDate"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(reader["StartDate"]),
                    EndDate = reader["EndDate"] == DBNull.Value ? DateTime.MinValue : Convert.ToDateTime(reader["EndDate"]),
                    AllDay = reader["AllDay"] != DBNull.Value && Convert.ToBoolean(reader["AllDay"]),
                    Subject = reader["Subject"] == DBNull.Value ? null : Convert.ToString(reader["Subject"]),
                    Description = reader["Description"] == DBNull.Value ? null : Convert.ToString(reader["Description"]),
                    Location = reader["Location"] == DBNull.Value ? null : Convert.ToString(reader["Location"]),
                    ResourceIds = reader["ResourceIDs"] == DBNull.Value ? null : Convert.ToString(reader["ResourceIDs"]),
                    RecurrenceInfoXml = reader["RecurrenceInfo"] == DBNull.Value ? null : Convert.ToString(reader["RecurrenceInfo"]),
                    ReminderInfo = GetBytesOrString(reader["ReminderInfo"]),
                    DataFieldOne = GetBytesOrString(reader["DataFieldOne"]),
                    DataFieldTwo = GetBytesOrString(reader["DataFieldTwo"]),
                    DataFieldThree = GetBytesOrString(reader["DataFieldThree"]),
                    DataFieldFour = GetBytesOrString(reader["DataFieldFour"]),
                    DataFieldFive = GetBytesOrString(reader["DataFieldFive"]),
                    DataFieldSix = GetBytesOrString(reader["DataFieldSix"]),
                    DataFieldSeven = GetBytesOrString(reader["DataFieldSeven"]),
                });
            }

            return results;
        }

        /// <summary>
        /// Opens the file with FileShare.ReadWrite, so the calendar can be read while another
        /// process holds it open for writing. Each Appointment element anywhere in the document
        /// becomes one record. ReminderInfo is not read on this path and stays unset.
        /// </summary>
        private async Task<List<SchedulerAppointmentRecord>> LoadAppointmentsFromXmlAsync(string filePath, CancellationToken cancellationToken)
        {
            await using var stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            var document = await XDocument.LoadAsync(stream, LoadOptions.None, cancellationToken);
            var appointments = new List<SchedulerAppointmentRecord>();

            foreach (var el in document.Descendants("Appointment"))
            {
                // Both the long and the short attribute names are accepted, and the long one wins
                // when both are present. Dates are parsed with the current culture and fall back
                // to DateTime.MinValue.
                var startValue = (string?)el.Attribute("StartDate") ?? (string?)el.Attribute("Start");
                var endValue = (string?)el.Attribute("EndDate") ?? (string?)el.Attribute("End");
                var idValue = (string?)el.Attribute("UniqueID") ?? (string?)el.Attribute("Id");
                var recurrenceXml = (string?)el.Attribute("RecurrenceInfo");
                // Recurrence may be stored as an attribute holding escaped XML or as a nested
                // element. The element is serialized without indentation, so both forms reach the
                // parser as one XML string.
                if (recurrenceXml == null)
                {
                    var recursNode = el.Element("RecurrenceInfo");
                    recurrenceXml = recursNode?.ToString(SaveOptions.DisableFormatting);
                }
                // Type uses the explicit XAttribute conversion, which throws on a non-integer
                // value instead of defaulting. One bad Type therefore aborts the whole load; the
                // check logs the error and runs nothing that minute.
                appointments.Add(new SchedulerAppointmentRecord
                {
                    UniqueId = int.TryParse(idValue, out var id) ? id : 0,
                    Type = (int?)el.Attribute("Type") ?? 0,
                    StartDate = DateTime.TryParse(startValue, out var start) ? start : DateTime.MinValue,
                    EndDate = DateTime.TryParse(endValue, out var end) ? end : DateTime.MinValue,
                    AllDay = bool.TryParse((string?)el.Attribute("AllDay"), out var allDay) && allDay,
                    Subject = (string?)el.Attribute("Subject"),
                    Description = (string?)el.Attribute("Description"),
                    Location = (string?)el.Attribute("Location"),
                    ResourceIds = (string?)el.Attribute("ResourceIDs"),
                    RecurrenceInfoXml = recurrenceXml,
                    DataFieldOne = ReadXmlCustomField(el, "DataFieldOne"),
                    DataFieldTwo = ReadXmlCustomField(el, "DataFieldTwo"),
                    DataFieldThree = ReadXmlCustomField(el, "DataFieldThree"),
                    DataFieldFour = ReadXmlCustomField(el, "DataFieldFour"),
                    DataFieldFive = ReadXmlCustomField(el, "DataFieldFive"),
                    DataFieldSix = ReadXmlCustomField(el, "DataFieldSix"),
                    DataFieldSeven = ReadXmlCustomField(el, "DataFieldSeven"),
                });
            }

            return appointments;
        }

        /// <summary>
        /// The stored span is tested first, and its end is inclusive: for the window 10:15–10:16,
        /// an appointment 10:00–10:15 still counts. Only when that test fails and recurrence XML
        /// exists is the pattern expanded, so a recurring row whose stored instance overlaps
        /// reports its stored times.
        /// </summary>
        private static bool AppointmentOccursInWindow(SchedulerAppointmentRecord appointment, DateTime windowStart, DateTime windowEnd, out DateTime occurrenceStart, out DateTime occurrenceEnd)
        {
            if (appointment.StartDate < windowEnd && appointment.EndDate >= windowStart)
            {
                occurrenceStart = appointment.StartDate;
                occurrenceEnd = appointment.EndDate;
                return true;
            }

            if (string.IsNullOrWhiteSpace(appointment.RecurrenceInfoXml))
            {
                occurrenceStart = DateTime.MinValue;
                occurrenceEnd = DateTime.MinValue;
                return false;
            }

            return RecurrenceOccursInWindow(appointment.RecurrenceInfoXml, windowStart, windowEnd, appointment.StartDate, appointment.EndDate, out occurrenceStart, out occurrenceEnd);
        }

        /// <summary>
        /// Used only for diagnostic logging. A one-off appointment qualifies only if it starts at
        /// or after the reference. A recurring one is searched over the next five years, and the
        /// first occurrence overlapping that range is returned, even if it started just before the
        /// reference.
        /// </summary>
        private static bool TryGetNextAppointmentWindow(SchedulerAppointmentRecord appointment, DateTime referenceTime, out DateTime nextStart, out DateTime nextEnd)
        {
            if (string.IsNullOrWhiteSpace(appointment.RecurrenceInfoXml))
            {
                if (appointment.StartDate >= referenceTime)
                {
                    nextStart = appointment.StartDate;
                    nextEnd = appointment.EndDate;
                    return true;
                }

                nextStart = DateTime.MinValue;
                nextEnd = DateTime.MinValue;
                return false;
            }

            var searchHorizon = referenceTime.AddYears(5);
            return RecurrenceOccursInWindow(
                appointment.RecurrenceInfoXml,
                referenceTime,
                searchHorizon,
                appointment.StartDate,
                appointment.EndDate,
                out nextStart,
                out nextEnd);
        }

        private static bool TryGetRecurrenceType(string recurrenceXml, out int recurrenceType)
        {
            recurrenceType = -1;
            try
            {
                var document = XDocument.Parse(recurrenceXml);
                var root = document.Root;
                if (root == null)
                    return false;

                var recurrenceTypeValue = (string?)root.Attribute("Type");
                return int.TryParse(recurrenceTypeValue, out recurrenceType);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Reads and trims the Id attribute of the recurrence root. A blank or missing Id, empty
        /// input and unparsable XML all return false with an empty string, so such rows never pair
        /// a changed occurrence with a pattern.
        /// </summary>
        private static bool TryGetRecurrenceId(string recurrenceXml, out string recurrenceId)
        {
            recurrenceId = string.Empty;
            if (string.IsNullOrWhiteSpace(recurrenceXml))
                return false;

            try
            {
                var document = XDocument.Parse(recurrenceXml);
                var root = document.Root;
                if (root == null)
                    return false;

                recurrenceId = ((string?)root.Attribute("Id") ?? string.Empty).Trim();
                return !string.IsNullOrWhiteSpace(recurrenceId);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Only type 3 rows with a recurrence Id look for a partner: the first type 1 row, other
        /// than the row itself, whose Id matches ignoring case. The partner's run markers are then
        /// checked as well, so a run recorded on the pattern row also blocks a rerun of the changed
        /// occurrence.
        /// </summary>
        private static SchedulerAppointmentRecord? FindRecurrencePatternForChangedOccurrence(SchedulerAppointmentRecord appointment, IEnumerable<SchedulerAppointmentRecord> appointments)
        {
            if (appointment.Type != AppointmentTypeChangedOccurrence || !TryGetRecurrenceId(appointment.RecurrenceInfoXml, out var recurrenceId))
                return null;

            return appointments.FirstOrDefault(candidate =>
                candidate.UniqueId != appointment.UniqueId &&
                candidate.Type == AppointmentTypePattern &&
                TryGetRecurrenceId(candidate.RecurrenceInfoXml, out var candidateRecurrenceId) &&
                string.Equals(candidateRecurrenceId, recurrenceId, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Parses the recurrence root once and collects its range, count and pattern attributes. It
        /// then tries each candidate type from GetCandidateRecurrenceTypes until one yields an
        /// occurrence overlapping the window. Any parse or date-arithmetic exception gives false,
        /// so a malformed pattern counts as not occurring.
        /// </summary>
        private static bool RecurrenceOccursInWindow(string recurrenceXml, DateTime windowStart, DateTime windowEnd, DateTime appointmentStart, DateTime appointmentEnd, out DateTime occurrenceStart, out DateTime occurrenceEnd)
        {
            try
            {
                var document = XDocument.Parse(recurrenceXml);
                var root = document.Root;
                if (root == null)
                {
                    occurrenceStart = DateTime.MinValue;
                    occurrenceEnd = DateTime.MinValue;
                    return false;
                }

                // The Start attribute anchors the pattern; a missing or unparsable Start falls
                // back to the appointment start. Each occurrence lasts as long as the
                // appointment's own span, clamped to zero when EndDate comes before StartDate.
                var rangeStart = DateTime.TryParse((string?)root.Attribute("Start"), out var recurrenceStart) ? recurrenceStart : appointmentStart;
                var duration = appointmentEnd - appointmentStart;
                if (duration < TimeSpan.Zero)
                    duration = TimeSpan.Zero;

                var recurrenceTypeValue = (string?)root.Attribute("Type");
                var rangeTypeValue = ReadIntAttribute(root, "Range");
                // Both spellings of the count attribute are accepted, and the first spelling is
                // tried first. Negative counts become 0, which IsOccurrenceAllowed treats as no
                // limit.
                var occurrenceLimit = Math.Max(0, ReadIntAttribute(root, "OccurrenceCount", ReadIntAttribute(root, "OccurenceCount")));
                var rangeEnd = DateTime.TryParse((string?)root.Attribute("End"), out var parsedRangeEnd)
                    ? parsedRangeEnd
                    : (DateTime?)null;
                // A Periodicity that is absent, unparsable or below 1 becomes 1. This keeps the
                // modulo and stepping arithmetic in the searchers away from zero.
                var periodicity = Math.Max(1, ReadIntAttribute(root, "Periodicity", 1));
                // Presence flags are kept apart from the parsed values because a present zero
                // attribute and a missing one both read as 0. Only presence drives the type guess
                // when Type is absent.
                var hasWeekDaysAttribute = root.Attribute("WeekDays") != null;
                var hasWeekOfMonthAttribute = root.Attribute("WeekOfMonth") != null;
                var hasDayNumberAttribute = root.Attribute("DayNumber") != null;
                var hasMonthAttribute = root.Attribute("Month") != null;
                var weekDays = ReadIntAttribute(root, "WeekDays");
                var weekOfMonth = ReadIntAttribute(root, "WeekOfMonth");
                var dayNumber = ReadIntAttribute(root, "DayNumber");
                var month = ReadIntAttribute(root, "Month");
                var searchRangeStart = rangeStart;

                // Only minute (4) and hour (5) intervals get this shift; the day, month and year
                // searchers build times from date parts. The slots are pure tick steps from Start,
                // so the Start is moved by the difference in local UTC offset between Start and
                // the window. Example: Start at offset -05:00 and window at -04:00 gives a +1 hour
                // shift, so a 09:00 anchor searches from 10:00.
                if (int.TryParse(recurrenceTypeValue, out var recurrenceType) && recurrenceType is 4 or 5)
                {
                    var source = TimeZoneInfo.Local;
                    if (source.SupportsDaylightSavingTime)
                    {
                        var windowOffset = source.GetUtcOffset(windowStart);
                        var rangeStartOffset = source.GetUtcOffset(rangeStart);
                        var rangeShift = windowOffset - rangeStartOffset;
                        if (rangeShift != TimeSpan.Zero)
                            searchRangeStart = rangeStart + rangeShift;
                    }
                }

                // Candidates are tried in the order the generator yields them, and the first one
                // that finds an occurrence wins.
                foreach (var candidateRecurrenceType in GetCandidateRecurrenceTypes(
                    recurrenceTypeValue,
                    hasWeekDaysAttribute,
                    hasWeekOfMonthAttribute,
                    hasDayNumberAttribute,
                    hasMonthAttribute))
                {
                    if (TryGetOccurrenceInWindow(
                        candidateRecurrenceType,
                        searchRangeStart,
                        duration,
                        windowStart,
                        windowEnd,
                        rangeTypeValue,
                        rangeEnd,
                        occurrenceLimit,
                        periodicity,
                        weekDays,
                        weekOfMonth,
                        dayNumber,
                        month,
                        out occurrenceStart,
                        out occurrenceEnd))
                    {
                        return true;
                    }
                }

                occurrenceStart = DateTime.MinValue;
                occurrenceEnd = DateTime.MinValue;
                return false;
            }
            catch
            {
                occurrenceStart = DateTime.MinValue;
                occurrenceEnd = DateTime.MinValue;
                return false;
            }
        }

        /// <summary>
        /// A numeric Type attribute is used on its own. Without one, the type is guessed from which
        /// pattern attributes exist, checked in the order Month, WeekOfMonth, WeekDays, DayNumber.
        /// A root with only WeekDays tries 0 then 1, one with WeekOfMonth tries 2 then 3, and a
        /// root with none of these falls back to 0.
        /// </summary>
        private static IEnumerable<int> GetCandidateRecurrenceTypes(
            string? recurrenceType,
            bool hasWeekDays,
            bool hasWeekOfMonth,
            bool hasDayNumber,
            bool hasMonth)
        {
            if (int.TryParse(recurrenceType, out var parsedRecurrenceType))
            {
                yield return parsedRecurrenceType;
                yield break;
            }

            if (hasMonth)
            {
                yield return 3;
                yield break;
            }

            if (hasWeekOfMonth)
            {
                yield return 2;
                yield return 3;
                yield break;
            }

            if (hasWeekDays)
            {
                yield return 0;
                yield return 1;
                yield break;
            }

            if (hasDayNumber)
            {
                yield return 2;
                yield return 3;
                yield break;
            }

            yield return 0;
        }

        /// <summary>
        /// A missing attribute and non-integer text both return the default.
        /// </summary>
        private static int ReadIntAttribute(XElement element, string attributeName, int defaultValue = 0)
        {
            return int.TryParse((string?)element.Attribute(attributeName), out var parsedValue) ? parsedValue : defaultValue;
        }

        /// <summary>
        /// Dispatches on the recurrence type. Types 0 and 1 search day by day, 2 and 3 step by
        /// months and years, and 4 and 5 step by a fixed interval of Periodicity minutes or hours.
        /// Any other value sets both outputs to MinValue and returns false through the tuple
        /// expression.
        /// </summary>
        private static bool TryGetOccurrenceInWindow(
            int recurrenceType,
            DateTime rangeStart,
            TimeSpan duration,
            DateTime windowStart,
            DateTime windowEnd,
            int rangeType,
            DateTime? rangeEnd,
            int occurrenceLimit,
            int periodicity,
            int weekDays,
            int weekOfMonth,
            int dayNumber,
            int month,
            out DateTime occurrenceStart,
            out DateTime occurrenceEnd)
        {
            return recurrenceType switch
            {
                0 => TryGetDailyOccurrenceInWindow(rangeStart, duration, windowStart, windowEnd, rangeType, rangeEnd, occurrenceLimit, periodicity, weekDays, out occurrenceStart, out occurrenceEnd),
                1 => TryGetWeeklyOccurrenceInWindow(rangeStart, duration, windowStart, windowEnd, rangeType, rangeEnd, occurrenceLimit, periodicity, weekDays, out occurrenceStart, out occurrenceEnd),
                2 => TryGetMonthlyOccurrenceInWindow(rangeStart, duration, windowStart, windowEnd, rangeType, rangeEnd, occurrenceLimit, periodicity, weekDays, weekOfMonth, dayNumber, out occurrenceStart, out occurrenceEnd),
                3 => TryGetYearlyOccurrenceInWindow(rangeStart, duration, windowStart, windowEnd, rangeType, rangeEnd, occurrenceLimit, periodicity, weekDays, weekOfMonth, dayNumber, month, out occurrenceStart, out occurrenceEnd),
                4 => TryGetFixedIntervalOccurrenceInWindow(rangeStart, duration, windowStart, windowEnd, rangeType, rangeEnd, occurrenceLimit, TimeSpan.FromMinutes(periodicity), out occurrenceStart, out occurrenceEnd),
                5 => TryGetFixedIntervalOccurrenceInWindow(rangeStart, duration, windowStart, windowEnd, rangeType, rangeEnd, occurrenceLimit, TimeSpan.FromHours(periodicity), out occurrenceStart, out occurrenceEnd),
                _ => (occurrenceStart = DateTime.MinValue, occurrenceEnd = DateTime.MinValue, false).Item3
            };
        }

        /// <summary>
        /// A positive mask other than 127 walks calendar days and keeps those whose flag is set,
        /// ignoring Periodicity; 62, for instance, is Monday to Friday (2+4+8+16+32). A mask of 0
        /// or 127 uses a fixed step of Periodicity days from the start instead.
        /// </summary>
        private static bool TryGetDailyOccurrenceInWindow(
            DateTime rangeStart,
            TimeSpan duration,
            DateTime windowStart,
            DateTime windowEnd,
            int rangeType,
            DateTime? rangeEnd,
            int occurrenceLimit,
            int periodicity,
            int weekDays,
            out DateTime occurrenceStart,
            out DateTime occurrenceEnd)
        {
            if (weekDays > 0 && weekDays != 127)
            {
                return TryGetDayBasedOccurrenceInWindow(
                    rangeStart,
                    duration,
                    windowStart,
                    windowEnd,
                    rangeType,
                    rangeEnd,
                    occurrenceLimit,
                    date => (date.Date - rangeStart.Date).Days >= 0 && MatchesWeekDays(date.DayOfWeek, weekDays),
                    date => date.AddDays(1),
                    out occurrenceStart,
                    out occurrenceEnd);
            }

            return TryGetFixedIntervalOccurrenceInWindow(rangeStart, duration, windowStart, windowEnd, rangeType, rangeEnd, occurrenceLimit, TimeSpan.FromDays(periodicity), out occurrenceStart, out occurrenceEnd);
        }

        /// <summary>
        /// Weeks are counted from the start date, not from a calendar week boundary. With
        /// Periodicity 2, a date 9 days after the start falls in week 1 and is skipped, while day
        /// 14 falls in week 2 and is allowed if its weekday flag is set. A mask of 0 falls back to
        /// the start's own weekday.
        /// </summary>
        private static bool TryGetWeeklyOccurrenceInWindow(
            DateTime rangeStart,
            TimeSpan duration,
            DateTime windowStart,
            DateTime windowEnd,
            int rangeType,
            DateTime? rangeEnd,
            int occurrenceLimit,
            int periodicity,
            int weekDays,
            out DateTime occurrenceStart,
            out DateTime occurrenceEnd)
        {
            var effectiveWeekDays = weekDays > 0 ? weekDays : ToWeekDayFlag(rangeStart.DayOfWeek);

            return TryGetDayBasedOccurrenceInWindow(
                rangeStart,
                duration,
                windowStart,
                windowEnd,
                rangeType,
                rangeEnd,
                occurrenceLimit,
                date =>
                {
                    var dayOffset = (date.Date - rangeStart.Date).Days;
                    if (dayOffset < 0)
                        return false;

                    var weekOffset = dayOffset / 7;
                    return weekOffset % periodicity == 0 && MatchesWeekDays(date.DayOfWeek, effectiveWeekDays);
                },
                date => date.AddDays(1),
                out occurrenceStart,
                out occurrenceEnd);
        }

        /// <summary>
        /// Stepping and occurrence counting are left to TryGetMonthBasedOccurrenceInWindow; the
        /// callback only picks the day inside each month visited.
        /// </summary>
        private static bool TryGetMonthlyOccurrenceInWindow(
            DateTime rangeStart,
            TimeSpan duration,
            DateTime windowStart,
            DateTime windowEnd,
            int rangeType,
            DateTime? rangeEnd,
            int occurrenceLimit,
            int periodicity,
            int weekDays,
            int weekOfMonth,
            int dayNumber,
            out DateTime occurrenceStart,
            out DateTime occurrenceEnd)
        {
            return TryGetMonthBasedOccurrenceInWindow(
                rangeStart,
                duration,
                windowStart,
                windowEnd,
                rangeType,
                rangeEnd,
                occurrenceLimit,
                periodicity,
                monthCursor => BuildMonthlyOccurrence(monthCursor, rangeStart, weekDays, weekOfMonth, dayNumber),
                out occurrenceStart,
                out occurrenceEnd);
        }

        /// <summary>
        /// A Month outside 1–12, or absent, falls back to the start's month. Each year visited
        /// yields at most one candidate in that month.
        /// </summary>
        private static bool TryGetYearlyOccurrenceInWindow(
            DateTime rangeStart,
            TimeSpan duration,
            DateTime windowStart,
            DateTime windowEnd,
            int rangeType,
            DateTime? rangeEnd,
            int occurrenceLimit,
            int periodicity,
            int weekDays,
            int weekOfMonth,
            int dayNumber,
            int month,
            out DateTime occurrenceStart,
            out DateTime occurrenceEnd)
        {
            var targetMonth = month is >= 1 and <= 12 ? month : rangeStart.Month;

            return TryGetYearBasedOccurrenceInWindow(
                rangeStart,
                duration,
                windowStart,
                windowEnd,
                rangeType,
                rangeEnd,
                occurrenceLimit,
                periodicity,
                year => BuildYearlyOccurrence(year, targetMonth, rangeStart, weekDays, weekOfMonth, dayNumber),
                out occurrenceStart,
                out occurrenceEnd);
        }

        /// <summary>
        /// Walks a grid of slots at Start plus index times interval and returns the first slot
        /// whose span overlaps the window. It gives up once a slot starts at or after windowEnd or
        /// is refused by the count or end-date limit.
        /// </summary>
        private static bool TryGetFixedIntervalOccurrenceInWindow(
            DateTime rangeStart,
            TimeSpan duration,
            DateTime windowStart,
            DateTime windowEnd,
            int rangeType,
            DateTime? rangeEnd,
            int occurrenceLimit,
            TimeSpan interval,
            out DateTime occurrenceStart,
            out DateTime occurrenceEnd)
        {
            // A non-positive interval would never advance the slot, so the method returns false at
            // once.
            if (interval <= TimeSpan.Zero)
            {
                occurrenceStart = DateTime.MinValue;
                occurrenceEnd = DateTime.MinValue;
                return false;
            }

            // Jumps straight to the slot just before the first one that could overlap, since slots
            // starting before windowStart minus duration end before the window. Example: start
            // 09:00, 15-minute interval, 5-minute duration and window 10:15–10:16 give a bound of
            // 10:10. That is 70 minutes, and 70 / 15 = 4.67, floored to index 4 (10:00).
            var windowStartBound = windowStart - duration;
            long index = 0;
            if (windowStartBound > rangeStart)
            {
                index = (long)Math.Floor((double)(windowStartBound - rangeStart).Ticks / interval.Ticks);
                if (index < 0)
                    index = 0;
            }

            // Continuing the example, index 4 ends at 10:05 and misses. Index 5 starts at 10:15,
            // ends at 10:20 and overlaps, so it is returned.
            while (true)
            {
                var candidateStart = rangeStart.AddTicks(interval.Ticks * index);
                if (candidateStart >= windowEnd)
                {
                    occurrenceStart = DateTime.MinValue;
                    occurrenceEnd = DateTime.MinValue;
                    return false;
                }

                // The slot number checked is index + 1, so an OccurrenceCount of 5 refuses index
                // 5. Both limits only tighten as the index grows, so once one slot is refused
                // every later slot would be too, and the loop stops.
                if (!IsOccurrenceAllowed(index + 1, candidateStart, rangeType, rangeEnd, occurrenceLimit))
                {
                    occurrenceStart = DateTime.MinValue;
                    occurrenceEnd = DateTime.MinValue;
                    return false;
                }

                var candidateEnd = candidateStart + duration;
                if (candidateStart < windowEnd && candidateEnd >= windowStart)
                {
                    occurrenceStart = candidateStart;
                    occurrenceEnd = candidateEnd;
                    return true;
                }

                index++;
            }
        }

        /// <summary>
        /// Walks calendar days from the later of the start date and the date of windowStart minus
        /// duration, up to the day after windowEnd. Earlier matching days are counted first, so the
        /// running total equals the occurrence number in the series, which IsOccurrenceAllowed
        /// needs for an OccurrenceCount limit.
        /// </summary>
        private static bool TryGetDayBasedOccurrenceInWindow(
            DateTime rangeStart,
            TimeSpan duration,
            DateTime windowStart,
            DateTime windowEnd,
            int rangeType,
            DateTime? rangeEnd,
            int occurrenceLimit,
            Func<DateTime, bool> isOccurrenceDate,
            Func<DateTime, DateTime> advance,
            out DateTime occurrenceStart,
            out DateTime occurrenceEnd)
        {
            var evaluationStartDate = (windowStart - duration).Date;
            if (evaluationStartDate < rangeStart.Date)
                evaluationStartDate = rangeStart.Date;

            // Counting runs from the range start date to the day before evaluation begins. When
            // evaluation begins on the start date, the end comes before the start and the count is
            // 0. The walk is linear in the days since the start, so an old series costs that many
            // predicate calls per check.
            var totalOccurrences = CountMatchingDays(rangeStart.Date, evaluationStartDate.AddDays(-1), isOccurrenceDate);
            var occurrenceDate = evaluationStartDate;

            while (occurrenceDate < windowEnd.Date.AddDays(1))
            {
                if (isOccurrenceDate(occurrenceDate))
                {
                    totalOccurrences++;
                    // Each matching date takes its time of day from the start, so every occurrence
                    // has the start's clock time and Kind, with milliseconds dropped.
                    var candidateStart = CombineDateAndTime(occurrenceDate, rangeStart);
                    // A refused occurrence does not end this walk as it does in the fixed-interval
                    // path; later dates are still visited but are refused as well.
                    if (IsOccurrenceAllowed(totalOccurrences, candidateStart, rangeType, rangeEnd, occurrenceLimit))
                    {
                        var candidateEnd = candidateStart + duration;
                        if (candidateStart < windowEnd && candidateEnd >= windowStart)
                        {
                            occurrenceStart = candidateStart;
                            occurrenceEnd = candidateEnd;
                            return true;
                        }
                    }
                }

                occurrenceDate = advance(occurrenceDate);
            }

            occurrenceStart = DateTime.MinValue;
            occurrenceEnd = DateTime.MinValue;
            return false;
        }

        /// <summary>
        /// Steps month by month on a grid of Periodicity months from the start's month. Grid months
        /// before the window's month are only counted, then the months near the window are tested
        /// for overlap. Example: Periodicity 3 and a window 7 months after the start give a month
        /// offset of 6.
        /// </summary>
        private static bool TryGetMonthBasedOccurrenceInWindow(
            DateTime rangeStart,
            TimeSpan duration,
            DateTime windowStart,
            DateTime windowEnd,
            int rangeType,
            DateTime? rangeEnd,
            int occurrenceLimit,
            int periodicity,
            Func<DateTime, DateTime?> buildOccurrence,
            out DateTime occurrenceStart,
            out DateTime occurrenceEnd)
        {
            var monthAnchor = new DateTime(rangeStart.Year, rangeStart.Month, 1, rangeStart.Hour, rangeStart.Minute, rangeStart.Second, rangeStart.Kind);
            var targetMonthAnchor = new DateTime(windowStart.Year, windowStart.Month, 1, rangeStart.Hour, rangeStart.Minute, rangeStart.Second, rangeStart.Kind);
            var monthSpan = GetMonthDifference(monthAnchor, targetMonthAnchor);
            // Aligns the first month examined to the grid at or before the window's month: a span
            // of 7 with Periodicity 3 gives 7 - 1 = 6. When the window lies before the start month
            // the offset comes out as 0.
            var monthOffset = Math.Max(0, monthSpan - monthSpan % periodicity);
            // Grid months skipped by monthOffset are replayed only to count their occurrences
            // toward OccurrenceCount, without testing them against the window.
            var occurrenceCount = 0;
            for (var skippedOffset = 0; skippedOffset < monthOffset; skippedOffset += periodicity)
            {
                var skippedOccurrence = buildOccurrence(monthAnchor.AddMonths(skippedOffset));
                // A candidate earlier than the start, such as a chosen day before the start day in
                // the first month, is not counted. The main loop skips such candidates in the same
                // way.
                if (skippedOccurrence != null && skippedOccurrence.Value >= rangeStart)
                    occurrenceCount++;
            }

            var monthCursor = monthAnchor.AddMonths(monthOffset);

            // The cursor sits on day 1 of each month, so the bound of windowEnd plus one month
            // makes sure the month holding the window is visited.
            while (monthCursor < windowEnd.AddMonths(1))
            {
                var occurrence = buildOccurrence(monthCursor);
                // A null candidate, such as an N-th weekday the month does not have, or one before
                // the start, is skipped without being counted.
                if (occurrence == null || occurrence.Value < rangeStart)
                {
                    monthCursor = monthCursor.AddMonths(periodicity);
                    continue;
                }

                occurrenceCount++;
                if (IsOccurrenceAllowed(occurrenceCount, occurrence.Value, rangeType, rangeEnd, occurrenceLimit))
                {
                    var occurrenceEndCandidate = occurrence.Value + duration;

                    if (occurrence.Value < windowEnd && occurrenceEndCandidate >= windowStart)
                    {
                        occurrenceStart = occurrence.Value;
                        occurrenceEnd = occurrenceEndCandidate;
                        return true;
                    }
                }

                monthCursor = monthCursor.AddMonths(periodicity);
            }

            occurrenceStart = DateTime.MinValue;
            occurrenceEnd = DateTime.MinValue;
            return false;
        }

        /// <summary>
        /// Same scheme as the month search, with years. Example: anchor year A, window in A+5 and
        /// Periodicity 2 give a span of 5 and a search start of A+4. Years A and A+2 are counted
        /// first, then the loop tests A+4 and A+6 and stops after windowEnd's year plus
        /// Periodicity.
        /// </summary>
        private static bool TryGetYearBasedOccurrenceInWindow(
            DateTime rangeStart,
            TimeSpan duration,
            DateTime windowStart,
            DateTime windowEnd,
            int rangeType,
            DateTime? rangeEnd,
            int occurrenceLimit,
            int periodicity,
            Func<int, DateTime?> buildOccurrence,
            out DateTime occurrenceStart,
            out DateTime occurrenceEnd)
        {
            var anchorYear = rangeStart.Year;
            var windowYear = windowStart.Year;
            var searchStartYear = anchorYear;
            if (windowYear > anchorYear)
            {
                var yearSpan = windowYear - anchorYear;
                searchStartYear = anchorYear + (yearSpan - (yearSpan % periodicity));
            }

            var occurrenceCount = 0;
            for (var alignedBeforeWindowYear = anchorYear; alignedBeforeWindowYear < searchStartYear; alignedBeforeWindowYear += periodicity)
            {
                var preWindowOccurrence = buildOccurrence(alignedBeforeWindowYear);
                if (preWindowOccurrence != null && preWindowOccurrence.Value >= rangeStart)
                    occurrenceCount++;
            }

            for (var year = searchStartYear; year <= windowEnd.Year + periodicity; year += periodicity)
            {
                var occurrence = buildOccurrence(year);
                if (occurrence == null || occurrence.Value < rangeStart)
                    continue;

                occurrenceCount++;
                if (IsOccurrenceAllowed(occurrenceCount, occurrence.Value, rangeType, rangeEnd, occurrenceLimit))
                {
                    var occurrenceEndCandidate = occurrence.Value + duration;
                    if (occurrence.Value < windowEnd && occurrenceEndCandidate >= windowStart)
                    {
                        occurrenceStart = occurrence.Value;
                        occurrenceEnd = occurrenceEndCandidate;
                        return true;
                    }
                }
            }

            occurrenceStart = DateTime.MinValue;
            occurrenceEnd = DateTime.MinValue;
            return false;
        }

        /// <summary>
        /// Both ends are inclusive, and an end before the start gives 0.
        /// </summary>
        private static int CountMatchingDays(DateTime startDate, DateTime endDate, Func<DateTime, bool> predicate)
        {
            if (endDate < startDate)
                return 0;

            var count = 0;
            for (var current = startDate; current <= endDate; current = current.AddDays(1))
            {
                if (predicate(current))
                    count++;
            }

            return count;
        }

        /// <summary>
        /// Range 1 limits by count and range 2 by end date. Any other range value, a limit of 0 or
        /// a missing End allows every occurrence. The end date is inclusive, so an occurrence
        /// starting exactly at End is kept. With a limit of 10, the 11th occurrence is refused.
        /// </summary>
        private static bool IsOccurrenceAllowed(long occurrenceIndex, DateTime occurrenceStart, int rangeType, DateTime? rangeEnd, int occurrenceLimit)
        {
            if (rangeType == 1 && occurrenceLimit > 0 && occurrenceIndex > occurrenceLimit)
                return false;

            if (rangeType == 2 && rangeEnd.HasValue && occurrenceStart > rangeEnd.Value)
                return false;

            return true;
        }

        /// <summary>
        /// Picks the day in one of three ways: the whole-month special case from
        /// ShouldTreatAsNthDayPattern, the N-th matching weekday when WeekOfMonth is set, or else a
        /// fixed day number clamped to the month's length. DayNumber 31 gives the 30th in a 30-day
        /// month and the 28th or 29th in February.
        /// </summary>
        private static DateTime? BuildMonthlyOccurrence(DateTime monthCursor, DateTime rangeStart, int weekDays, int weekOfMonth, int dayNumber)
        {
            if (ShouldTreatAsNthDayPattern(rangeStart, weekDays, weekOfMonth, dayNumber))
            {
                var effectiveWeekOfMonth = weekOfMonth > 0 ? weekOfMonth : 1;
                // A mask of 0 is widened to all seven days (0x7F), so the N-th weekday becomes
                // simply the N-th day of the month.
                var effectiveWeekDays = weekDays > 0 ? weekDays : 0x7F;
                return BuildNthWeekdayOfMonthOccurrence(monthCursor.Year, monthCursor.Month, rangeStart, effectiveWeekDays, effectiveWeekOfMonth);
            }

            if (weekOfMonth > 0)
            {
                var effectiveWeekDays = weekDays > 0 ? weekDays : 0x7F;
                return BuildNthWeekdayOfMonthOccurrence(monthCursor.Year, monthCursor.Month, rangeStart, effectiveWeekDays, weekOfMonth);
            }

            var dayOfMonth = dayNumber > 0 ? dayNumber : rangeStart.Day;
            var daysInMonth = DateTime.DaysInMonth(monthCursor.Year, monthCursor.Month);
            dayOfMonth = Math.Min(dayOfMonth, daysInMonth);
            return new DateTime(monthCursor.Year, monthCursor.Month, dayOfMonth, rangeStart.Hour, rangeStart.Minute, rangeStart.Second, rangeStart.Kind);
        }

        /// <summary>
        /// Same day selection as BuildMonthlyOccurrence, applied to a fixed month of the given
        /// year.
        /// </summary>
        private static DateTime? BuildYearlyOccurrence(int year, int month, DateTime rangeStart, int weekDays, int weekOfMonth, int dayNumber)
        {
            if (ShouldTreatAsNthDayPattern(rangeStart, weekDays, weekOfMonth, dayNumber))
            {
                var effectiveWeekOfMonth = weekOfMonth > 0 ? weekOfMonth : 1;
                var effectiveWeekDays = weekDays > 0 ? weekDays : 0x7F;
                return BuildNthWeekdayOfMonthOccurrence(year, month, rangeStart, effectiveWeekDays, effectiveWeekOfMonth);
            }

            if (weekOfMonth > 0)
            {
                var effectiveWeekDays = weekDays > 0 ? weekDays : 0x7F;
                return BuildNthWeekdayOfMonthOccurrence(year, month, rangeStart, effectiveWeekDays, weekOfMonth);
            }

            var dayOfMonth = dayNumber > 0 ? dayNumber : rangeStart.Day;
            var daysInMonth = DateTime.DaysInMonth(year, month);
            dayOfMonth = Math.Min(dayOfMonth, daysInMonth);
            return new DateTime(year, month, dayOfMonth, rangeStart.Hour, rangeStart.Minute, rangeStart.Second, rangeStart.Kind);
        }

        /// <summary>
        /// True only when the start is on day 1, no weekday mask or week number is set, and
        /// DayNumber equals the length of the start's month, such as 30 for a start in a 30-day
        /// month. Such a row is then built as the first day of each month, not the clamped
        /// DayNumber.
        /// </summary>
        private static bool ShouldTreatAsNthDayPattern(DateTime rangeStart, int weekDays, int weekOfMonth, int dayNumber)
        {
            var daysInMonth = DateTime.DaysInMonth(rangeStart.Year, rangeStart.Month);
            return dayNumber == daysInMonth && weekDays == 0 && weekOfMonth == 0 && rangeStart.Day == 1;
        }

        /// <summary>
        /// Lists the month's days whose weekday flag is set and picks the WeekOfMonth-th one, where
        /// 5 always means the last match. With mask 62 and week 1 the result is the first
        /// Monday-to-Friday day. A week number beyond the list of matches, or below 1, returns
        /// null.
        /// </summary>
        private static DateTime? BuildNthWeekdayOfMonthOccurrence(int year, int month, DateTime rangeStart, int weekDays, int weekOfMonth)
        {
            var matchingDates = new List<DateTime>();
            for (var day = 1; day <= DateTime.DaysInMonth(year, month); day++)
            {
                var candidate = new DateTime(year, month, day);
                if (MatchesWeekDays(candidate.DayOfWeek, weekDays))
                    matchingDates.Add(candidate);
            }

            if (matchingDates.Count == 0)
                return null;

            DateTime occurrenceDate;
            if (weekOfMonth == 5)
            {
                occurrenceDate = matchingDates[^1];
            }
            else
            {
                var index = weekOfMonth - 1;
                if (index < 0 || index >= matchingDates.Count)
                    return null;

                occurrenceDate = matchingDates[index];
            }

            return new DateTime(
                occurrenceDate.Year,
                occurrenceDate.Month,
                occurrenceDate.Day,
                rangeStart.Hour,
                rangeStart.Minute,
                rangeStart.Second,
                rangeStart.Kind);
        }

        /// <summary>
        /// Tests the day's bit in the mask, so a mask of 0 matches no day.
        /// </summary>
        private static bool MatchesWeekDays(DayOfWeek dayOfWeek, int weekDays)
        {
            return (weekDays & ToWeekDayFlag(dayOfWeek)) != 0;
        }

        /// <summary>
        /// Sunday is bit 0 through Saturday bit 6, so all seven days together make 127 (0x7F).
        /// </summary>
        private static int ToWeekDayFlag(DayOfWeek dayOfWeek)
        {
            return dayOfWeek switch
            {
                DayOfWeek.Sunday => 1,
                DayOfWeek.Monday => 2,
                DayOfWeek.Tuesday => 4,
                DayOfWeek.Wednesday => 8,
                DayOfWeek.Thursday => 16,
                DayOfWeek.Friday => 32,
                DayOfWeek.Saturday => 64,
                _ => 0
            };
        }

        /// <summary>
        /// Counts whole calendar months and ignores the day: month 11 of one year to month 2 of the
        /// next gives 12 + 2 - 11 = 3.
        /// </summary>
        private static int GetMonthDifference(DateTime start, DateTime end)
        {
            return ((end.Year - start.Year) * 12) + end.Month - start.Month;
        }

        /// <summary>
        /// Seconds and Kind come from the time source; milliseconds are dropped.
        /// </summary>
        private static DateTime CombineDateAndTime(DateTime date, DateTime timeSource)
        {
            return new DateTime(date.Year, date.Month, date.Day, timeSource.Hour, timeSource.Minute, timeSource.Second, timeSource.Kind);
        }

        /// <summary>
        /// Writes back only the three history fields of one row, matched by UniqueID. It opens its
        /// own connection, so the daily trim opens one connection per appointment. Null fields are
        /// written as SQL NULL, and a row whose UniqueID is gone simply updates nothing.
        /// </summary>
        private async Task UpdateAppointmentHistoryFieldsAsync(SchedulerAppointmentRecord appointment, CancellationToken cancellationToken)
        {
            var conInfo = ReadConInfo(_vdmSettings.SchedulerConnection);
            var connectionString = BuildConnectionString(conInfo);
            await using var connection = new SqlConnection(connectionString);
            await connection.OpenAsync(cancellationToken);

            const string sql = @"
    UPDATE Appointments
    SET
        DataFieldFour = @DataFieldFour,
        DataFieldSix = @DataFieldSix,
        DataFieldSeven = @DataFieldSeven
    WHERE UniqueID = @UniqueID";

            await using var command = new SqlCommand(sql, connection);
            command.Parameters.AddWithValue("@UniqueID", appointment.UniqueId);
            command.Parameters.Add("@DataFieldFour", SqlDbType.VarBinary).Value = (object?)appointment.DataFieldFour ?? DBNull.Value;
            command.Parameters.Add("@DataFieldSix", SqlDbType.VarBinary).Value = (object?)appointment.DataFieldSix ?? DBNull.Value;
            command.Parameters.Add("@DataFieldSeven", SqlDbType.VarBinary).Value = (object?)appointment.DataFieldSeven ?? DBNull.Value;
            await command.ExecuteNonQueryAsync(cancellationToken);
        }
        /// <summary>
        /// DataFieldFive may hold a flag or a list of times. A stored true means running for any
        /// occurrence. Otherwise the row is running only if some stored time falls in
        /// [occurrenceStart, occurrenceEnd), with the end excluded. Times stored as strings are
        /// parsed, and unparsable ones are dropped.
        /// </summary>
        private static bool ScheduleRunning(SchedulerAppointmentRecord appointment, DateTime occurrenceStart, DateTime occurrenceEnd)
        {
            if (SchedulerCustomFieldReader.ReadCustomField<bool?>(appointment.DataFieldFive) == true)
                return true;

            var runningTimes = SchedulerCustomFieldReader.ReadCustomField<List<DateTime>>(appointment.DataFieldFive);
            if (runningTimes == null || runningTimes.Count == 0)
            {
                var runningTimeStrings = SchedulerCustomFieldReader.ReadCustomField<List<string>>(appointment.DataFieldFive);
                if (runningTimeStrings != null && runningTimeStrings.Count > 0)
                    runningTimes = runningTimeStrings.Select(SchedulerCustomFieldReader.ReadDateTime).Where(x => x.HasValue).Select(x => x!.Value).ToList();
            }
            if (runningTimes == null || runningTimes.Count == 0)
                return false;

            return runningTimes.Any(x => x >= occurrenceStart && x < occurrenceEnd);
        }

        /// <summary>
        /// Either the row itself or its pattern row can mark the occurrence as running.
        /// </summary>
        private static bool ScheduleRunning(SchedulerAppointmentRecord appointment, SchedulerAppointmentRecord? recurrencePattern, DateTime occurrenceStart, DateTime occurrenceEnd)
        {
            if (ScheduleRunning(appointment, occurrenceStart, occurrenceEnd))
                return true;

            return recurrencePattern != null && ScheduleRunning(recurrencePattern, occurrenceStart, occurrenceEnd);
        }

        /// <summary>
        /// Checks the single last-run time in DataFieldThree, then the list in DataFieldSeven, both
        /// against the half-open occurrence span. For an occurrence 10:15–10:20, a run at 10:15:03
        /// counts and a run at 10:20:00 does not.
        /// </summary>
        private static bool AppointmentRanForOccurrence(SchedulerAppointmentRecord appointment, DateTime occurrenceStart, DateTime occurrenceEnd)
        {
            var lastRun = SchedulerCustomFieldReader.ReadDateTime(appointment.DataFieldThree);
            if (lastRun.HasValue && lastRun.Value >= occurrenceStart && lastRun.Value < occurrenceEnd)
                return true;

            var completedRuns = SchedulerCustomFieldReader.ReadCustomField<List<DateTime>>(appointment.DataFieldSeven);
            if (completedRuns == null || completedRuns.Count == 0)
            {
                var completedRunStrings = SchedulerCustomFieldReader.ReadCustomField<List<string>>(appointment.DataFieldSeven);
                if (completedRunStrings != null && completedRunStrings.Count > 0)
                    completedRuns = completedRunStrings.Select(SchedulerCustomFieldReader.ReadDateTime).Where(x => x.HasValue).Select(x => x!.Value).ToList();
            }

            return completedRuns != null && completedRuns.Any(x => x >= occurrenceStart && x < occurrenceEnd);
        }

        /// <summary>
        /// A run recorded on either the changed occurrence or its pattern row counts for this
        /// occurrence.
        /// </summary>
        private static bool AppointmentRanForOccurrence(SchedulerAppointmentRecord appointment, SchedulerAppointmentRecord? recurrencePattern, DateTime occurrenceStart, DateTime occurrenceEnd)
        {
            if (AppointmentRanForOccurrence(appointment, occurrenceStart, occurrenceEnd))
                return true;

            return recurrencePattern != null && AppointmentRanForOccurrence(recurrencePattern, occurrenceStart, occurrenceEnd);
        }

        /// <summary>
        /// Returns the later of the two DataFieldThree times, or MinValue when neither parses. The
        /// check loop uses it only in the diagnostic log text.
        /// </summary>
        private static DateTime GetMostRecentLastRun(SchedulerAppointmentRecord appointment, SchedulerAppointmentRecord? recurrencePattern)
        {
            var lastRun = SchedulerCustomFieldReader.ReadDateTime(appointment.DataFieldThree) ?? DateTime.MinValue;

            if (recurrencePattern != null)
            {
                var patternLastRun = SchedulerCustomFieldReader.ReadDateTime(recurrencePattern.DataFieldThree) ?? DateTime.MinValue;
                if (patternLastRun > lastRun)
                    lastRun = patternLastRun;
            }

            return lastRun;
        }

        /// <summary>
        /// A blank or missing attribute gives null, matching how the SQL path turns DBNull into
        /// null.
        /// </summary>
        private static byte[]? ReadXmlCustomField(XElement node, string attributeName)
        {
            var value = (string?)node.Attribute(attributeName);
            if (string.IsNullOrWhiteSpace(value))
                return null;

            return DecodeXmlBinaryValue(value);
        }

        /// <summary>
        /// Prefixes are matched ignoring case. Text without a known prefix is kept as its UTF-8
        /// bytes, so the field readers see raw text in byte form.
        /// </summary>
        private static byte[] DecodeXmlBinaryValue(string value)
        {
            if (value.StartsWith("~Xtra#Array", StringComparison.OrdinalIgnoreCase))
                return DecodeXtraArray(value);

            if (value.StartsWith("~Xtra#Base64", StringComparison.OrdinalIgnoreCase))
                return DecodeXtraBase64(value);

            return Encoding.UTF8.GetBytes(value);
        }

        /// <summary>
        /// Everything after the prefix is decoded as Base64. Invalid Base64 falls back to the UTF-8
        /// bytes of the whole value, prefix included.
        /// </summary>
        private static byte[] DecodeXtraBase64(string value)
        {
            var base64Part = value.Substring("~Xtra#Base64".Length);
            try
            {
                return Convert.FromBase64String(base64Part);
            }
            catch
            {
                return Encoding.UTF8.GetBytes(value);
            }
        }

        /// <summary>
        /// Splits the whole value on commas and keeps each token that parses as a byte from 0 to
        /// 255 in the invariant culture. Other tokens are dropped, including the one carrying the
        /// prefix, since it starts with a tilde. Tokens 12, 300 and 7 give bytes 12 and 7. If no
        /// token parses, the UTF-8 bytes of the whole text are returned.
        /// </summary>
        private static byte[] DecodeXtraArray(string value)
        {
            try
            {
                var trimmed = value.Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
                var bytes = new List<byte>();

                foreach (var x in trimmed)
                {
                    if (byte.TryParse(x, NumberStyles.Integer, CultureInfo.InvariantCulture, out var b))
                        bytes.Add(b);
                }

                return bytes.Count > 0 ? bytes.ToArray() : Encoding.UTF8.GetBytes(value);
            }
            catch
            {
                return Encoding.UTF8.GetBytes(value);
            }
        }

        /// <summary>
        /// Does one minute's work in order: the duplicate check, loading the appointments, deciding
        /// whether anything is due in the current minute, starting the runner at most once, then
        /// daily maintenance when due. Every exception, cancellation included, is caught and logged
        /// here, so one failing check never stops the service loop.
        /// </summary>
        private async Task RunSchedulerCheckAsync(CancellationToken cancellationToken)
        {
            try
            {
                // Duplicates are removed before the load, so the list read next already reflects
                // the cleanup.
                RunScheduledDuplicateCleanup();

                var results = await LoadAppointmentsAsync(cancellationToken);

                WriteLog(_processId, string.Empty, "Calendar Loaded", false, string.Empty, "Info", 6053, _vdmSettings.EnableServiceTimerLogging);

                // The interval is the current whole minute: at 10:15:42 it is 10:15:00–10:16:00.
                // Because the loop wakes just after a boundary, this is normally the minute that
                // has just begun.
                var currentTime = DateTime.Now;
                var intervalDate = new DateTime(currentTime.Year, currentTime.Month, currentTime.Day, currentTime.Hour, currentTime.Minute, 0);
                var intervalEnd = intervalDate.AddMinutes(1);
                var bRun = false;
                WriteLog(_processId, string.Empty, $"Interval: {intervalDate:yyyy-MM-dd HH:mm:ss} - {intervalEnd:yyyy-MM-dd HH:mm:ss}", false, string.Empty, "Info", 6054, _vdmSettings.EnableServiceTimerLogging);

                foreach (var appointment in results)
                {
                    // Deleted-occurrence rows are skipped before any window test, so they never
                    // trigger a run.
                    if (appointment.Type == AppointmentTypeDeletedOccurrence)
                    {
                        LogAppointmentWindow(appointment, false, DateTime.MinValue, DateTime.MinValue, intervalDate, intervalEnd, DateTime.MinValue, false, false, false, "Skipped: deleted recurrence occurrence.");
                        continue;
                    }

                    var occursNow = AppointmentOccursInWindow(appointment, intervalDate, intervalEnd, out var occurrenceStart, out var occurrenceEnd);
                    if (!occursNow)
                    {
                        LogAppointmentWindow(appointment, occursNow, occurrenceStart, occurrenceEnd, intervalDate, intervalEnd, DateTime.MinValue, false, false, false, "Skipped: appointment does not occur in the current interval.");
                        continue;
                    }

                    // Scans the full list for each due row; it returns null for anything other
                    // than a changed occurrence.
                    var recurrencePattern = FindRecurrencePatternForChangedOccurrence(appointment, results);

                    var lastRun = GetMostRecentLastRun(appointment, recurrencePattern);
                    var failedJobs = SchedulerCustomFieldReader.ReadCustomField<List<string>>(appointment.DataFieldFour) ?? new List<string>();
                    var running = ScheduleRunning(appointment, recurrencePattern, occurrenceStart, occurrenceEnd);
                    var jobName = SchedulerCustomFieldReader.ReadString(appointment.DataFieldOne);

                    // An occurrence already recorded as run is skipped even when failed jobs are
                    // waiting, so retries only happen in an occurrence that has no recorded run
                    // yet.
                    var ranForCurrentOccurrence = AppointmentRanForOccurrence(appointment, recurrencePattern, occurrenceStart, occurrenceEnd);
                    if (ranForCurrentOccurrence)
                    {
                        LogAppointmentWindow(appointment, occursNow, occurrenceStart, occurrenceEnd, intervalDate, intervalEnd, lastRun, running, ranForCurrentOccurrence, false, "Skipped: last run already falls inside the current occurrence window.");
                        continue;
                    }

                    // Failed jobs trigger a run even when DataFieldOne names no job. Both run
                    // branches break out of the loop, so the first qualifying row decides, and
                    // later rows are neither evaluated nor logged this minute.
                    if (failedJobs.Count > 0 && !running)
                    {
                        LogAppointmentWindow(appointment, occursNow, occurrenceStart, occurrenceEnd, intervalDate, intervalEnd, lastRun, running, ranForCurrentOccurrence, true, $"Will run: {failedJobs.Count} failed job(s) are waiting to be retried.");
                        bRun = true;
                        break;
                    }

                    if (!running && !string.IsNullOrWhiteSpace(jobName))
                    {
                        LogAppointmentWindow(appointment, occursNow, occurrenceStart, occurrenceEnd, intervalDate, intervalEnd, lastRun, running, ranForCurrentOccurrence, true, "Will run: appointment is due, has jobs configured, and is not currently marked as running from the service.");
                        bRun = true;
                        break;
                    }

                    var skipReason = running
                        ? "Skipped: appointment is already marked as running from the service for this occurrence."
                        : "Skipped: no pending failed jobs and no runnable jobs were found for this occurrence.";
                    LogAppointmentWindow(appointment, occursNow, occurrenceStart, occurrenceEnd, intervalDate, intervalEnd, lastRun, running, ranForCurrentOccurrence, false, skipReason);
                }

                if (bRun)
                {
                    // Configuration is tried under Name before ExecutablePath; an empty path makes
                    // Process.Start throw, and the outer catch logs that. ArgumentList passes each
                    // value as one argument. The runner receives the interval start in
                    // current-culture text, not any appointment id.
                    var exe = _configuration["Name"] ?? _configuration["ExecutablePath"] ?? string.Empty;
                    var process = new Process();
                    process.StartInfo.FileName = exe;
                    process.StartInfo.ArgumentList.Add(_vdmSettings.ServiceDefaultConnection ?? string.Empty);
                    process.StartInfo.ArgumentList.Add("AS");
                    process.StartInfo.ArgumentList.Add("SERVICE");
                    process.StartInfo.ArgumentList.Add(intervalDate.ToString());
                    WriteLog(_processId, string.Empty, "Schedules detected to run. Command sent: " + string.Join(" ", process.StartInfo.ArgumentList.Select(argument => $"\"{argument}\"")), false, string.Empty, "Info", 6056);
                    process.Start();
                }
                else
                {
                    WriteLog(_processId, string.Empty, "No Schedules to run", false, string.Empty, "Info", 6055, _vdmSettings.EnableServiceTimerLogging);
                }

                if (DateTime.Now >= _checkClearHistory)
                {
                    // RunBackup logs its own query failures, so this handler only catches errors
                    // raised before its query runs, such as folder creation. Errors from the
                    // backup prune are ignored.
                    try { RunBackup(); } catch (Exception ex) { WriteLog(_processId, string.Empty, "Error creating scheduler backup: " + ex.Message, false, string.Empty, "Info", 6076, _vdmSettings.EnableServiceTimerLogging); }
                    try { CleanBackupFiles(); } catch { }
                    // The next maintenance is set for the same minute 24 hours later, counted from
                    // when this one ran.
                    _checkClearHistory = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.Hour, DateTime.Now.Minute, 0).AddHours(24);
                    WriteLog(_processId, string.Empty, $"Clearing History for {results.Count} appointments. History older than {_vdmSettings.SchedulerHistoricalDataRetention} days will be removed.", false, string.Empty, "Info", 6068, _vdmSettings.EnableServiceTimerLogging);
                    try
                    {
                        // The failed, completed and unrun lists are trimmed by age for every
                        // appointment, including ones that are not due. In file mode the trimmed
                        // values stay in this in-memory list, which is discarded after the check.
                        foreach (var item in results)
                        {
                            // One failure, such as a lost connection, stops the pass for the
                            // remaining appointments, which are next trimmed 24 hours later.
                            var failedJobs = SchedulerCustomFieldReader.ReadCustomField<List<string>>(item.DataFieldFour) ?? new List<string>();
                            WriteLog(_processId, string.Empty, $"Historical Failed Jobs for {item.Subject}: {failedJobs.Count}.", false, string.Empty, "Info", 6069, _vdmSettings.EnableServiceTimerLogging);
                            item.DataFieldFour = SchedulerCustomFieldWriter.WriteCustomField(CleanFailedJobs(item.Subject ?? string.Empty, failedJobs));

                            var completedJobs = SchedulerCustomFieldReader.ReadCustomField<List<DateTime>>(item.DataFieldSix) ?? new List<DateTime>();
                            WriteLog(_processId, string.Empty, $"Historical Completed Executions for {item.Subject}: {completedJobs.Count}.", false, string.Empty, "Info", 6069, _vdmSettings.EnableServiceTimerLogging);
                            item.DataFieldSix = SchedulerCustomFieldWriter.WriteCustomField(CleanHistoricalJobs(item.Subject ?? string.Empty, completedJobs));

                            var unrunJobs = SchedulerCustomFieldReader.ReadCustomField<List<DateTime>>(item.DataFieldSeven) ?? new List<DateTime>();
                            var cleanedUnrunJobs = CleanHistoricalJobs(item.Subject ?? string.Empty, unrunJobs);
                            item.DataFieldSeven = SchedulerCustomFieldWriter.WriteCustomField(cleanedUnrunJobs);

                            if (_vdmSettings.SchedulerUseSQL)
                                await UpdateAppointmentHistoryFieldsAsync(item, cancellationToken);
                        }
                    }
                    catch (Exception ex) { WriteLog(_processId, string.Empty, "Error clearing job history: " + ex.Message, false, string.Empty, "Error", 6070); }
                }
                else
                {
                    WriteLog(_processId, string.Empty, $"Next History Clear at {_checkClearHistory}.", false, string.Empty, "Info", 6073, _vdmSettings.EnableServiceTimerLogging);
                }

                var nextRun = RoundUpToNextMinute(DateTime.Now);
                WriteLog(_processId, string.Empty, "Next Schedule Service Check: " + nextRun.ToString(), false, string.Empty, "Info", 6059, _vdmSettings.EnableServiceTimerLogging);
            }
            catch (Exception ex)
            {
                WriteLog(_processId, string.Empty, "Error Checking Schedule: " + ex.Message, false, string.Empty, "Error", 6057);
            }
            finally
            {
                GC.Collect();
            }
        }
        /// <summary>
        /// Returns at once unless diagnostic logging is on, which also skips the five-year
        /// next-window search. The next window is sought from the end of the current occurrence
        /// when there is one, otherwise from the end of the interval.
        /// </summary>
        private void LogAppointmentWindow(
            SchedulerAppointmentRecord appointment,
            bool occursNow,
            DateTime occurrenceStart,
            DateTime occurrenceEnd,
            DateTime intervalDate,
            DateTime intervalEnd,
            DateTime lastRun,
            bool running,
            bool ranForCurrentOccurrence,
            bool willRun,
            string decisionReason)
        {
            if (!_vdmSettings.AppointmentDiagnosticLogging)
                return;

            var nextLookupReference = occursNow && occurrenceEnd > DateTime.MinValue ? occurrenceEnd : intervalEnd;
            var hasNextWindow = TryGetNextAppointmentWindow(appointment, nextLookupReference, out var nextStart, out var nextEnd);
            var subject = string.IsNullOrWhiteSpace(appointment.Subject) ? "(no subject)" : appointment.Subject;
            var currentWindow = occursNow ? $"{occurrenceStart:yyyy-MM-dd HH:mm:ss} - {occurrenceEnd:yyyy-MM-dd HH:mm:ss}" : "none";
            var nextWindow = hasNextWindow ? $"{nextStart:yyyy-MM-dd HH:mm:ss} - {nextEnd:yyyy-MM-dd HH:mm:ss}" : "none";
            var lastRunText = lastRun == DateTime.MinValue ? "none" : $"{lastRun:yyyy-MM-dd HH:mm:ss}";

            WriteLog(
                _processId,
                string.Empty,
                $"Appointment {appointment.UniqueId} [{subject}] interval {intervalDate:yyyy-MM-dd HH:mm:ss} - {intervalEnd:yyyy-MM-dd HH:mm:ss}; occursNow={occursNow}; willRun={willRun}; running={running}; alreadyRanCurrentOccurrence={ranForCurrentOccurrence}; lastRun={lastRunText}; current window={currentWindow}; next window={nextWindow}; reason={decisionReason}",
                false,
                string.Empty,
                "Info",
                6182,
                _vdmSettings.AppointmentDiagnosticLogging);
        }

        /// <summary>
        /// Each entry is split on "||" and its fifth part parsed as a timestamp. An entry is kept
        /// when the whole days since then are at most the retention. Entries with fewer than five
        /// parts or an unparsable time are dropped. With retention 30, an entry 30 days 23 hours
        /// old gives Days 30 and stays, while one 31 days old goes.
        /// </summary>
        private List<string> CleanFailedJobs(string name, List<string> currentFailedJobs)
        {
            var cleanedFailures = new List<string>();

            foreach (var item in currentFailedJobs)
            {
                try
                {
                    var failureInfo = item.Split("||", StringSplitOptions.None);
                    if (failureInfo.Length >= 5 && DateTime.TryParse(failureInfo[4], out var timestamp))
                    {
                        var days = (DateTime.Now - timestamp).Days;
                        if (days <= _vdmSettings.SchedulerHistoricalDataRetention)
                            cleanedFailures.Add(item);
                    }
                }
                catch (Exception ex)
                {
                    WriteLog(_processId, string.Empty, name + ": Error Updating Historical Failed Jobs: " + ex.Message, false, string.Empty, "Error", 6072);
                }
            }

            WriteLog(_processId, string.Empty, $"{name}: Updated Historical Failed Jobs count:{cleanedFailures.Count}", false, string.Empty, "Info", 6067, _vdmSettings.EnableServiceTimerLogging);
            return cleanedFailures;
        }

        /// <summary>
        /// Keeps times whose whole-day age is at most the retention. Future times give a negative
        /// age and are always kept.
        /// </summary>
        private List<DateTime> CleanHistoricalJobs(string name, List<DateTime> currentCompletedJobs)
        {
            var cleanedCompleted = new List<DateTime>();

            foreach (var item in currentCompletedJobs)
            {
                try
                {
                    var days = (DateTime.Now - item).Days;
                    if (days <= _vdmSettings.SchedulerHistoricalDataRetention)
                        cleanedCompleted.Add(item);
                }
                catch (Exception ex)
                {
                    WriteLog(_processId, string.Empty, name + ": Error Updating Historical Completed Executions: " + ex.Message, false, string.Empty, "Error", 6073);
                }
            }

            WriteLog(_processId, string.Empty, $"{name}: Updated Historical Completed Executions: {cleanedCompleted.Count}", false, string.Empty, "Info", 6071, _vdmSettings.EnableServiceTimerLogging);
            return cleanedCompleted;
        }

        /// <summary>
        /// Decrypts one stored profile value with the given password through Simple3Des and
        /// disposes it afterwards.
        /// </summary>
        private static string DecodeItem(string cipherText, string password)
        {
            using var des = new Simple3Des(password);
            return des.DecryptData(cipherText);
        }

        /// <summary>
        /// Reads the named profile from Scheduler_Connections under the profiles folder. Each line
        /// is split on "!!", with part 1 as the key and part 2 as an encrypted value whose password
        /// includes this machine's name. Unknown keys and lines with fewer than three parts are
        /// ignored. Any failure, from a missing file to a decryption error, returns a fresh default
        /// model.
        /// </summary>
        private SchedulerConnectionModel ReadConInfo(string name)
        {
            try
            {
                var con = new SchedulerConnectionModel();
                var filePath = Path.Combine(_vdmSettings.ProfilesDirectory, "Scheduler_Connections", name + ".vdmsp");
                var profile = File.ReadAllLines(filePath);
                var machineName = Environment.MachineName;

                foreach (var item in profile)
                {
                    var connectionInfo = item.Split("!!", StringSplitOptions.None);
                    if (connectionInfo.Length < 3)
                        continue;

                    switch (connectionInfo[1])
                    {
                        case "Server":
                            con.Server = DecodeItem(connectionInfo[2], machineName + "-PROFILE_KEY_PLACEHOLDER");
                            break;
                        case "Database":
                            con.Database = DecodeItem(connectionInfo[2], machineName + "-PROFILE_KEY_PLACEHOLDER");
                            break;
                        case "DatabaseLoginUserName":
                            con.UserName = DecodeItem(connectionInfo[2], machineName + "-PROFILE_KEY_PLACEHOLDER");
                            break;
                        case "DatabaseLoginPassword":
                            con.Password = DecodeItem(connectionInfo[2], machineName + "-PROFILE_KEY_PLACEHOLDER");
                            break;
                        case "TrustedConnection":
                            con.Trusted = bool.TryParse(DecodeItem(connectionInfo[2], machineName + "-PROFILE_KEY_PLACEHOLDER"), out var trusted) && trusted;
                            break;
                        case "TLSSSL":
                            con.TLSSSL = bool.TryParse(DecodeItem(connectionInfo[2], machineName + "-PROFILE_KEY_PLACEHOLDER"), out var tlssl) && tlssl;
                            break;
                        case "Encrypted":
                            con.Encrypted = bool.TryParse(DecodeItem(connectionInfo[2], machineName + "-PROFILE_KEY_PLACEHOLDER"), out var encrypted) && encrypted;
                            break;
                        case "TrustServerCertificate":
                            con.TrustServerCertificate = bool.TryParse(DecodeItem(connectionInfo[2], machineName + "-PROFILE_KEY_PLACEHOLDER"), out var trustServerCertificate) && trustServerCertificate;
                            break;
                    }
                }

                // A server written as host,port is split at the first comma: "db01,1433" gives
                // Server db01 and Port 1433. Any parts after a second comma are discarded.
                if (con.Server.Contains(','))
                {
                    var serverParts = con.Server.Split(',', StringSplitOptions.None);
                    if (serverParts.Length > 1)
                    {
                        con.Server = serverParts[0];
                        con.Port = serverParts[1];
                    }
                }

                return con;
            }
            catch
            {
                return new SchedulerConnectionModel();
            }
        }
        /// <summary>
        /// Deletes .bak files whose creation time is at least the retention in whole days old, so
        /// with 30 a file exactly 30 days old goes. Backups only exist in SQL mode. A failure on
        /// one file is logged, and the rest are still processed.
        /// </summary>
        private void CleanBackupFiles()
        {
            if (!_vdmSettings.SchedulerUseSQL)
                return;

            var backupDir = Path.Combine(_vdmSettings.ServiceCalendarLocation, "CalendarBackups");
            WriteLog(_processId, string.Empty, "Clearing historical backups.", false, string.Empty, "Info", 6077, _vdmSettings.EnableServiceTimerLogging);
            if (!Directory.Exists(backupDir))
                return;

            var backupFiles = Directory.GetFiles(backupDir, "*.bak");
            var now = DateTime.Now;
            var age = _vdmSettings.SchedulerHistoricalDataRetention;
            foreach (var backupFile in backupFiles)
            {
                try
                {
                    var fileDate = File.GetCreationTime(backupFile);
                    var difference = now.Subtract(fileDate).Days;
                    if (difference >= age)
                        File.Delete(backupFile);
                }
                catch (Exception ex)
                {
                    WriteLog(_processId, string.Empty, "Error deleting historical backup. " + ex.Message, false, string.Empty, "Error", 6078, _vdmSettings.EnableServiceTimerLogging);
                }
            }

            WriteLog(_processId, string.Empty, "Finished clearing historical backups.", false, string.Empty, "Info", 6079, _vdmSettings.EnableServiceTimerLogging);
        }

        /// <summary>
        /// Only SQL mode is checked. A backup always comes before the delete. Detection errors are
        /// logged and the minute's check goes on with the load.
        /// </summary>
        private void RunScheduledDuplicateCleanup()
        {
            if (!_vdmSettings.SchedulerUseSQL)
                return;

            try
            {
                var duplicateIds = GetDuplicateAppointmentIds();
                if (duplicateIds.Count > 0)
                {
                    WriteLog(_processId, string.Empty, $"Scheduler duplicate appointment UniqueID(s) detected: {string.Join(", ", duplicateIds)}. Backup and cleanup will run.", false, string.Empty, "Info", 6180, _vdmSettings.EnableServiceTimerLogging);
                    RunBackup();
                    RunDupeCleanup();
                }
            }
            catch (Exception ex)
            {
                WriteLog(_processId, string.Empty, "Error checking scheduler duplicates: " + ex.Message, false, string.Empty, "Error", 6182, _vdmSettings.EnableServiceTimerLogging);
            }
        }

        /// <summary>
        /// Groups rows of Type 1 and 2 by the recurrence Start, WeekDays, Id and FirstDayOfWeek
        /// read from the XML, and takes the highest UniqueID from each group with more than one
        /// row. A group of three is therefore reported once and loses one row per cleanup.
        /// RecurrenceInfo that fails the XML cast makes the whole query throw.
        /// </summary>
        private List<int> GetDuplicateAppointmentIds()
        {
            if (!_vdmSettings.SchedulerUseSQL)
                return new List<int>();

            var conInfo = ReadConInfo(_vdmSettings.SchedulerConnection);
            var connectionString = BuildConnectionString(conInfo);
            using var connection = new SqlConnection(connectionString);
            connection.Open();

            const string detectDuplicatesSql = @"
WITH ParsedRecurrence AS (
    SELECT A.UniqueID, A.Type, CAST(A.RecurrenceInfo AS XML) AS RecurrenceXml
    FROM Appointments AS A
    WHERE A.Type IN (1, 2)
),
Extraction AS (
    SELECT
        UniqueID,
        RecurrenceXml.value('(/RecurrenceInfo/@Start)[1]', 'datetime') AS RecStart,
        RecurrenceXml.value('(/RecurrenceInfo/@WeekDays)[1]', 'int') AS RecWeekDays,
        RecurrenceXml.value('(/RecurrenceInfo/@Id)[1]', 'uniqueidentifier') AS RecId,
        RecurrenceXml.value('(/RecurrenceInfo/@FirstDayOfWeek)[1]', 'int') AS RecFirstDayOfWeek
    FROM ParsedRecurrence
),
Duplicates AS (
    SELECT MAX(UniqueID) AS ToDeleteID
    FROM Extraction
    GROUP BY RecStart, RecWeekDays, RecId, RecFirstDayOfWeek
    HAVING COUNT(*) > 1
)
SELECT A.*
FROM Appointments AS A
INNER JOIN Duplicates AS D ON A.UniqueID = D.ToDeleteID;";

            using var detectCommand = new SqlCommand(detectDuplicatesSql, connection);
            using var duplicateReader = detectCommand.ExecuteReader();
            var duplicateIds = new List<int>();
            while (duplicateReader.Read())
            {
                if (duplicateReader["UniqueID"] != DBNull.Value)
                    duplicateIds.Add(Convert.ToInt32(duplicateReader["UniqueID"]));
            }

            return duplicateIds;
        }

        /// <summary>
        /// Runs BACKUP DATABASE on the server, so the folder path is resolved on the database
        /// server's file system, while the local folder is created on the service's machine. The
        /// file is named after the database plus the server clock, using style 112 for the date and
        /// the first five characters of style 108, colons removed, for the time. A blank database
        /// name falls back to Master. Errors are logged, not thrown.
        /// </summary>
        private void RunBackup()
        {
            if (!_vdmSettings.SchedulerUseSQL)
                return;

            WriteLog(_processId, string.Empty, "Initializing scheduler backup.", false, string.Empty, "Info", 6075, _vdmSettings.EnableServiceTimerLogging);
            var conInfo = ReadConInfo(_vdmSettings.SchedulerConnection);
            var connectionString = BuildConnectionString(conInfo);
            var dbName = string.IsNullOrWhiteSpace(conInfo.Database) ? "Master" : conInfo.Database;

            var backupDir = Path.Combine(_vdmSettings.ServiceCalendarLocation, "CalendarBackups");
            if (!Directory.Exists(backupDir))
                Directory.CreateDirectory(backupDir);

            const string backupSql = @"
DECLARE @fileName NVARCHAR(260),
        @sqlCmd NVARCHAR(MAX),
        @dateSuffix NVARCHAR(50);

SELECT @dateSuffix = CONVERT(NVARCHAR, GETDATE(), 112) + REPLACE(CONVERT(NVARCHAR(5), GETDATE(), 108), ':', '');
SET @fileName = @backupDir + N'\\' + @dbName + N'_' + @dateSuffix + '.bak';
SET @sqlCmd = N'BACKUP DATABASE ' + QUOTENAME(@dbName) + N' TO DISK = @fileName';
EXEC sp_executesql @sqlCmd, N'@fileName NVARCHAR(260)', @fileName;";
            using var connection = new SqlConnection(connectionString);
            try
            {
                connection.Open();
                using var command = new SqlCommand(backupSql, connection);
                command.Parameters.Add("@backupDir", SqlDbType.NVarChar, 260).Value = backupDir;
                command.Parameters.Add("@dbName", SqlDbType.NVarChar, 128).Value = dbName;
                command.ExecuteNonQuery();
                WriteLog(_processId, string.Empty, "Backup created successfully.", false, string.Empty, "Info", 6076, _vdmSettings.EnableServiceTimerLogging);
            }
            catch (Exception ex)
            {
                WriteLog(_processId, string.Empty, "Error creating scheduler backup" + ex.Message, false, string.Empty, "Error", 6074, _vdmSettings.EnableServiceTimerLogging);
            }
        }

        /// <summary>
        /// Uses the same grouping as GetDuplicateAppointmentIds but deletes the rows it picks. The
        /// two queries must stay identical, or the IDs logged on detection will not match the rows
        /// removed.
        /// </summary>
        private void RunDupeCleanup()
        {
            if (!_vdmSettings.SchedulerUseSQL)
                return;

            WriteLog(_processId, string.Empty, "Initializing scheduler duplicate cleanup.", false, string.Empty, "Info", 6175, _vdmSettings.EnableServiceTimerLogging);
            var conInfo = ReadConInfo(_vdmSettings.SchedulerConnection);
            var connectionString = BuildConnectionString(conInfo);
            using var connection = new SqlConnection(connectionString);
            try
            {
                connection.Open();

                const string cleanupSql = @"
WITH ParsedRecurrence AS (
    SELECT A.UniqueID, A.Type, CAST(A.RecurrenceInfo AS XML) AS RecurrenceXml
    FROM Appointments AS A
    WHERE A.Type IN (1, 2)
),
Extraction AS (
    SELECT
        UniqueID,
        RecurrenceXml.value('(/RecurrenceInfo/@Start)[1]', 'datetime') AS RecStart,
        RecurrenceXml.value('(/RecurrenceInfo/@WeekDays)[1]', 'int') AS RecWeekDays,
        RecurrenceXml.value('(/RecurrenceInfo/@Id)[1]', 'uniqueidentifier') AS RecId,
        RecurrenceXml.value('(/RecurrenceInfo/@FirstDayOfWeek)[1]', 'int') AS RecFirstDayOfWeek
    FROM ParsedRecurrence
),
Duplicates AS (
    SELECT MAX(UniqueID) AS ToDeleteID
    FROM Extraction
    GROUP BY RecStart, RecWeekDays, RecId, RecFirstDayOfWeek
    HAVING COUNT(*) > 1
)
DELETE A
FROM Appointments AS A
INNER JOIN Duplicates AS D ON A.UniqueID = D.ToDeleteID;";

                using var command = new SqlCommand(cleanupSql, connection);
                var deletedRows = command.ExecuteNonQuery();
                WriteLog(_processId, string.Empty, $"Deleted {deletedRows} duplicate scheduler appointment(s).", false, string.Empty, "Info", 6176, _vdmSettings.EnableServiceTimerLogging);
            }
            catch (Exception ex)
            {
                WriteLog(_processId, string.Empty, "Error clearing duplicates " + ex.Message, false, string.Empty, "Error", 6177, _vdmSettings.EnableServiceTimerLogging);
            }
        }

        /// <summary>
        /// Encrypted converts from bool to the client's encrypt option, Mandatory when true and
        /// Optional when false. Trusted uses Windows authentication and leaves user and password
        /// unset. Otherwise SQL credentials are set, and PersistSecurityInfo false keeps the
        /// password out of the connection's string once it is open.
        /// </summary>
        private static string BuildConnectionString(SchedulerConnectionModel con)
        {
            var builder = new SqlConnectionStringBuilder
            {
                DataSource = con.Server,
                InitialCatalog = con.Database,
                ConnectTimeout = 30,
                Encrypt = (SqlConnectionEncryptOption)con.Encrypted,
                TrustServerCertificate = con.TrustServerCertificate
            };

            if (con.Trusted)
            {
                builder.IntegratedSecurity = true;
            }
            else
            {
                builder.UserID = con.UserName;
                builder.Password = con.Password;
                builder.PersistSecurityInfo = false;
                builder.PacketSize = 4096;
            }

            return builder.ConnectionString;
        }

        private static DateTime GetLastDayOfMonth(DateTime dtDate)
        {
            var firstDayOfMonth = new DateTime(dtDate.Year, dtDate.Month, 1);
            firstDayOfMonth = firstDayOfMonth.AddMonths(1);
            return firstDayOfMonth.AddDays(-1);
        }

        /// <summary>
        /// Records this process's id and counts running processes under two fixed names; both
        /// values appear in every log entry. A failure leaves the previous values, which are 0 at
        /// startup.
        /// </summary>
        public void SetProcessID()
        {
            try
            {
                _processId = Process.GetCurrentProcess().Id;
                var vdmProcesses = Process.GetProcessesByName("VDM");
                var vdm64Processes = Process.GetProcessesByName("BRATAREX");
                _applicationCount = vdmProcesses.Length + vdm64Processes.Length;
            }
            catch
            {
            }
        }
        /// <summary>
        /// Does nothing when writeLogs is false, which is how the timer and diagnostic flags
        /// silence routine messages. Newlines in the message are flattened so each entry stays one
        /// line of the daily file. Every error inside is swallowed, a failing file write included,
        /// so logging never breaks a check.
        /// </summary>
        public void WriteLog(int processId, string job, string message, bool asError, string location, string type, int id, bool writeLogs = true)
        {
            try
            {
                if (!writeLogs)
                    return;

                if (!Directory.Exists(_vdmSettings.LogsDirectory))
                    Directory.CreateDirectory(_vdmSettings.LogsDirectory);

                message = message.Replace(Environment.NewLine, " ");
                var currentProcess = Process.GetCurrentProcess();
                var version = typeof(Worker).Assembly.GetName().Version?.ToString() ?? "1.0.0.0";
                // Error entries carry an "Error:" section, plus a location when one is given; all
                // other types use "Message:".
                var eventText =
                    $"Log Type: {type} | Version: {version} | Scheduler Service | Process ID: {processId} | Sessions Open: {_applicationCount} | Mem Usage: {Math.Round(currentProcess.WorkingSet64 / 1024.0 / 1024.0)} | User: {Environment.UserName} | Workstation: {Environment.MachineName} | Log ID: {id} | Type: {"Service"} | Connection Information | " +
                    ((type == "Error")
                        ? " | Error: " + message + (string.IsNullOrWhiteSpace(location) ? string.Empty : " | Location: " + location)
                        : " | Message: " + message);

                AppendRawLogEntry(eventText);

                // With event logging on, the source is created on first use, which needs
                // administrative rights. A failure here is written to the text file under log id
                // 6860 together with the recovery hint.
                if (_vdmSettings.WriteLogsToEvents)
                {
                    try
                    {
                        var eventLogSource = GetEventLogSource();
                        if (!EventLog.SourceExists(eventLogSource))
                            EventLog.CreateEventSource(new EventSourceCreationData(eventLogSource, "Application"));

                        var eventType = type switch
                        {
                            "Success" => EventLogEntryType.SuccessAudit,
                            "Error" => EventLogEntryType.Error,
                            "Warning" => EventLogEntryType.Warning,
                            _ => EventLogEntryType.Information
                        };

                        WriteEvent(processId, job, message, asError, location, eventType, id);
                    }
                    catch (Exception ex)
                    {
                        WriteEventLogFailureToRawLog(processId, job, message, location, id, 6860, "Error writing to event logs: " + ex.Message + " " + GetEventLogRecoveryInstruction());
                    }
                }
            }
            catch
            {
            }
        }
        /// <summary>
        /// Appends to a file named after today's date, opened per entry with FileShare.ReadWrite so
        /// other writers of the same file are not blocked. Exceptions reach the caller.
        /// </summary>
        private void AppendRawLogEntry(string eventText)
        {
            if (!Directory.Exists(_vdmSettings.LogsDirectory))
                Directory.CreateDirectory(_vdmSettings.LogsDirectory);

            var logFileName = Path.Combine(_vdmSettings.LogsDirectory, $"VDMJobLog_{DateTime.Now:yyyyMMdd}.txt");
            using var stream = new FileStream(logFileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
            using var writer = new StreamWriter(stream);
            writer.Write(DateTime.Now.ToString() + " | " + eventText + Environment.NewLine);
        }
        /// <summary>
        /// Builds an Error entry that carries the event-log failure along with the original id,
        /// job, message and location, and writes it straight to the text file. It bypasses
        /// WriteLog, so it cannot loop back into the event log.
        /// </summary>
        private void WriteEventLogFailureToRawLog(int processId, string job, string originalMessage, string location, int originalId, int failureLogId, string eventLogFailureMessage)
        {
            try
            {
                var safeEventError = (eventLogFailureMessage ?? string.Empty).Replace(Environment.NewLine, " ");
                var safeOriginalMessage = (originalMessage ?? string.Empty).Replace(Environment.NewLine, " ");
                var version = typeof(Worker).Assembly.GetName().Version?.ToString() ?? "1.0.0.0";
                var currentProcess = Process.GetCurrentProcess();
                var eventText =
                    $"Log Type: Error | Version: {version} | Scheduler Service | Process ID: {processId} | Sessions Open: {_applicationCount} | Mem Usage: {Math.Round(currentProcess.WorkingSet64 / 1024.0 / 1024.0)} | User: {Environment.UserName} | Workstation: {Environment.MachineName} | Log ID: {failureLogId} | Type: Event Log Failure | Connection Information | Error: {safeEventError} | Original Log ID: {originalId}";

                if (!string.IsNullOrWhiteSpace(job))
                    eventText += " | Original Job: " + job;

                if (!string.IsNullOrWhiteSpace(safeOriginalMessage))
                    eventText += " | Original Message: " + safeOriginalMessage;

                if (!string.IsNullOrWhiteSpace(location))
                    eventText += " | Original Location: " + location;

                AppendRawLogEntry(eventText);
            }
            catch
            {
            }
        }
        /// <summary>
        /// Service:Name from configuration, or else the installer's default name, selects the event
        /// source. An unrecognised name falls back to the default entry, so the source is always
        /// one of the three listed names.
        /// </summary>
        private string GetEventLogSource()
        {
            var configuredServiceName = _configuration["Service:Name"] ?? LegacyProjectInstaller.SName;
            return configuredServiceName switch
            {
                "Elreria Reports Scheduler Service" => "Elreria Reports Scheduler Service",
                "Analytics Scheduler Service" => "Analytics Scheduler Service",
                "NorvaVel VDM Scheduler Service" => "NorvaVel VDM Scheduler Service",
                _ => "NorvaVel VDM Scheduler Service",
            };
        }

        /// <summary>
        /// The product name in the hint is chosen from the same configured service name as the
        /// event source.
        /// </summary>
        private string GetEventLogRecoveryInstruction()
        {
            var productName = GetEventLogProductName();
            return $"Action: Launch {productName} as Administrator, then toggle Write to Event Logs off and back on to recreate the Windows Event Log source.";
        }

        private string GetEventLogProductName()
        {
            var configuredServiceName = _configuration["Service:Name"] ?? LegacyProjectInstaller.SName;
            return configuredServiceName switch
            {
                "Elreria Reports Scheduler Service" => "Elreria Reports",
                "Analytics Scheduler Service" => "Analytics",
                "NorvaVel VDM Scheduler Service" => "NorvaVel VDM",
                _ => "NorvaVel VDM",
            };
        }

        /// <summary>
        /// Writes one multi-line entry under the chosen source, with id as the event ID. Error and
        /// FailureAudit entries show an "Error:" block with an optional location; other types show
        /// a blank line and then the message.
        /// </summary>
        public void WriteEvent(int processId, string job, string message, bool asError, string location, EventLogEntryType type, int id)
        {
            var eventLogSource = GetEventLogSource();
            var version = typeof(Worker).Assembly.GetName().Version?.ToString() ?? "1.0.0.0";
            var eventText =
                $"Version: {version}{Environment.NewLine}Process ID: {processId}{Environment.NewLine}Sessions Open: {_applicationCount}{Environment.NewLine}User: {Environment.UserName}{Environment.NewLine}Type: {"Manual"}{Environment.NewLine}" +
                ((string.IsNullOrWhiteSpace(job)) ? string.Empty : "Job: " + job + Environment.NewLine) +
                ((type == EventLogEntryType.Error || type == EventLogEntryType.FailureAudit)
                    ? ("Error: " + message + Environment.NewLine + (string.IsNullOrWhiteSpace(location) ? string.Empty : "Location: " + location + Environment.NewLine))
                    : Environment.NewLine + message);
            using var eventLog = new EventLog("Application", Environment.MachineName, eventLogSource);
            eventLog.WriteEntry(eventText, type, id);
        }

        /// <summary>
        /// The first line of the file is skipped. Each later line is split on "!!", with part 1 as
        /// the key and part 2 as the value, and extra parts are ignored, as are unknown keys. A
        /// malformed bool or int throws and stops the load; lines read before it stay applied, and
        /// the error is logged.
        /// </summary>
        public void LoadSettingsOptions(Settings settingsToLoad, string fileName)
        {
            if (!File.Exists(fileName))
                return;

            try
            {
                var lines = File.ReadAllLines(fileName);
                // The loop reads lines[count + 1], so it runs one time fewer than the file has
                // lines and never touches the first line.
                for (var count = 0; count < lines.Length - 1; count++)
                {
                    var settingLine = lines[count + 1];
                    var splitLine = settingLine.Split("!!", StringSplitOptions.None);
                    if (splitLine.Length < 3)
                        continue;

                    switch (splitLine[1])
                    {
                        case "ImpliedAND":
                            settingsToLoad.ImpliedandOption = bool.Parse(splitLine[2]);
                            break;
                        case "ManageMedOption":
                            settingsToLoad.ManageMedOption = splitLine[2];
                            break;
                        case "NLSDates":
                            settingsToLoad.NLSDates = bool.Parse(splitLine[2]);
                            break;
                        case "ClientSideGrouping":
                            settingsToLoad.CSG = bool.Parse(splitLine[2]);
                            break;
                        case "ClientSideSorting":
                            settingsToLoad.CSS = bool.Parse(splitLine[2]);
                            break;
                        case "CompanyID":
                            settingsToLoad.CompanyID = splitLine[2];
                            break;
                        case "SCS":
                            settingsToLoad.SpecialCharacterSupport = bool.Parse(splitLine[2]);
                            break;
                        case "SCSBrackets":
                            settingsToLoad.SCSBrackets = bool.Parse(splitLine[2]);
                            break;
                        case "SmartFiltering":
                            settingsToLoad.SmartFiltering = bool.Parse(splitLine[2]);
                            break;
                        case "MaxListSize":
                            settingsToLoad.MaxListSize = int.Parse(splitLine[2]);
                            break;
                        case "BestFitAllOnSearch":
                            settingsToLoad.BestFitAllOnSearch = bool.Parse(splitLine[2]);
                            break;
                        case "DefaultVDMViewDirectory":
                            // A blank directory value falls back to a subfolder of MyDoc; a
                            // non-blank value is stored as written.
                            settingsToLoad.DefaultViewDirectoryRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? Path.Combine(settingsToLoad.MyDoc, "VDMQV") : splitLine[2];
                            break;
                        case "DefaultVDMDashboardDirectory":
                            settingsToLoad.DefaultDashboardDirectoryRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? Path.Combine(settingsToLoad.MyDoc, "VDMDB") : splitLine[2];
                            break;
                        case "DefaultVDMFormulasDirectory":
                            settingsToLoad.DefaultFormulasDirectoryRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? Path.Combine(settingsToLoad.MyDoc, "Formulas") : splitLine[2];
                            break;
                        case "DefaultVDMFormatsDirectory":
                            settingsToLoad.DefaultFormatDirectoryRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? Path.Combine(settingsToLoad.MyDoc, "Formats") : splitLine[2];
                            break;
                        case "DefaultVDMAutoSchedulerDirectory":
                            settingsToLoad.AutoSchedulerDirectoryRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? Path.Combine(settingsToLoad.MyDoc, "AutoSchedule") : splitLine[2];
                            break;
                        case "DefaultVDMLinkingDirectory":
                            settingsToLoad.LinkingDirectoryRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? Path.Combine(settingsToLoad.MyDoc, "Linking") : splitLine[2];
                            break;
                        case "DefaultVDMListsDirectory":
                            settingsToLoad.ListsDirectoryRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? Path.Combine(settingsToLoad.MyDoc, "VDMLists") : splitLine[2];
                            break;
                        case "DefaultVDMProfilesDirectory":
                            settingsToLoad.ProfilesDirectoryRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? Path.Combine(settingsToLoad.MyDoc, "Profiles") : splitLine[2];
                            break;
                        case "DefaultVDMLogsDirectory":
                            settingsToLoad.LogsDirectoryRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? Path.Combine(settingsToLoad.MyDoc, "Logs") : splitLine[2];
                            break;
                        case "DefaultFavoriteTablesDirectory":
                            settingsToLoad.FavoriteTablesDirectoryRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? Path.Combine(settingsToLoad.MyDoc, "Favorites") : splitLine[2];
                            break;
                        case "InsightsDirectory":
                            settingsToLoad.InsightsDirectoryRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? Path.Combine(settingsToLoad.MyDoc, "Insights") : splitLine[2];
                            break;
                        case "CalendarLocation":
                            settingsToLoad.CalendarLocationRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? settingsToLoad.MyDoc : splitLine[2];
                            break;
                        case "LoadInsights":
                            settingsToLoad.LoadInsights = bool.Parse(splitLine[2]);
                            break;
                        case "InsightsLayoutDirectory":
                            settingsToLoad.InsightsLayoutDirectoryRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? Path.Combine(settingsToLoad.MyDoc, "Insights") : splitLine[2];
                            break;
                        case "DefaultInsightsLayoutFile":
                            settingsToLoad.DefaultInsightsLayoutFileRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? Path.Combine(settingsToLoad.MyDoc, "Insights") : splitLine[2];
                            break;
                        case "TemplatesDirectory":
                            settingsToLoad.TemplatesDirectoryRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? Path.Combine(settingsToLoad.MyDoc, "Templates") : splitLine[2];
                            break;
                        case "DefaultVDMMapsDirectory":
                            settingsToLoad.MapsDirectoryRaw = string.IsNullOrWhiteSpace(splitLine[2]) ? Path.Combine(settingsToLoad.MyDoc, "Logs") : splitLine[2];
                            break;
                        case "QuaneVoOptions":
                            settingsToLoad.WebOptionsFile = splitLine[2];
                            break;
                        case "PersistentConnection":
                            settingsToLoad.PersistentConnection = bool.Parse(splitLine[2]);
                            break;
                        case "Site":
                            settingsToLoad.IsSiteLicense = bool.Parse(splitLine[2]);
                            break;
                        case "VerboseLogging":
                            settingsToLoad.VerboseLogging = bool.Parse(splitLine[2]);
                            break;
                        case "AvailableUpdate":
                            settingsToLoad.UpdateAvailable = bool.Parse(splitLine[2]);
                            break;
                        case "DefaultUpdatesDirectory":
                            settingsToLoad.UpdatesDirectoryRaw = splitLine[2];
                            break;
                        case "AutoComplete":
                            settingsToLoad.AutoComplete = bool.Parse(splitLine[2]);
                            break;
                        case "AutoCompleteFilter":
                            settingsToLoad.AdvQueryFilterType = splitLine[2];
                            break;
                        case "SQLQueryDelay":
                            settingsToLoad.QueryDelay = int.Parse(splitLine[2]);
                            break;
                        case "UseFRChartWizard":
                            settingsToLoad.UseChartWizard = bool.Parse(splitLine[2]);
                            break;
                        // Both keys set IdleTimeOut, so whichever comes later in the file wins.
                        case "PersistentConnectionMinutes":
                            settingsToLoad.IdleTimeOut = int.Parse(splitLine[2]);
                            break;
                        case "IdleTimeoutLength":
                            settingsToLoad.IdleTimeOut = int.Parse(splitLine[2]);
                            break;
                        case "WriteLogsToEvents":
                            settingsToLoad.WriteLogsToEvents = bool.Parse(splitLine[2]);
                            break;
                        case "MDSSQLDatabase":
                            settingsToLoad.SQLDatabase = splitLine[2];
                            break;
                        case "DefaultConnection":
                            settingsToLoad.DefaultConnection = splitLine[2];
                            break;
                        case "LoadAllConnections":
                            settingsToLoad.LoadAllConnections = bool.Parse(splitLine[2]);
                            break;
                        case "WriteHeartBeat":
                            settingsToLoad.WriteHeartBeat = bool.Parse(splitLine[2]);
                            break;
                        case "HeartbeatDuration":
                            settingsToLoad.HeartbeatDuration = int.Parse(splitLine[2]);
                            break;
                        case "ConnectionAttemptLimit":
                            settingsToLoad.ConnectionAttemptLimit = int.Parse(splitLine[2]);
                            break;
                        case "DisplayCommunity":
                            settingsToLoad.DisplayCommunity = bool.Parse(splitLine[2]);
                            break;
                        case "Promotion":
                            settingsToLoad.Promotion = splitLine[2];
                            break;
                        case "CommandTablesDirectory":
                            settingsToLoad.CommandTablesDirectoryRaw = splitLine[2];
                            break;
                        case "ServiceCalendarLocation":
                            settingsToLoad.ServiceCalendarlocationRaw = splitLine[2];
                            break;
                        case "ServiceDefaultConnection":
                            settingsToLoad.ServiceDefaultConnection = splitLine[2];
                            break;
                        case "EnableServiceTimerLogging":
                            settingsToLoad.EnableServiceTimerLogging = bool.Parse(splitLine[2]);
                            break;
                        case "AppointmentDiagnosticLogging":
                            settingsToLoad.AppointmentDiagnosticLogging = bool.Parse(splitLine[2]);
                            break;
                        case "SchedulerSQLDatabase":
                            // This value is the profile name ReadConInfo looks up under
                            // Scheduler_Connections for every SQL operation.
                            settingsToLoad.SchedulerConnection = splitLine[2];
                            break;
                        case "SchedulerUseSQL":
                            settingsToLoad.SchedulerUseSQL = bool.Parse(splitLine[2]);
                            break;
                        case "SchedulerHistoricalDataRetention":
                            // The retention in days drives CleanFailedJobs, CleanHistoricalJobs
                            // and CleanBackupFiles.
                            settingsToLoad.SchedulerHistoricalDataRetention = int.Parse(splitLine[2]);
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLog(_processId, string.Empty, "Error reading options file" + ex.Message, false, string.Empty, "Error", 6050);
            }
        }
    }
}
