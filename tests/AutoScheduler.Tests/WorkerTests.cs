// The C# worker's minute pass, its recurrence and due-job rules, the options file, and the custom fields.
using System.Reflection;
using System.Text;
using AutoScheduler;
using AutoScheduler.Models.Scheduler;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

/// <summary>
/// xUnit builds a new instance for each test, so every test gets its own temporary directory, which
/// Dispose deletes with everything in it.
/// </summary>
public class WorkerTests : IDisposable
{
    private readonly string dir = Directory.CreateTempSubdirectory("autosched").FullName;
    /// <summary>
    /// The script writes this file, so its existence shows the program was started, and it holds
    /// one argument per line.
    /// </summary>
    private string Calls => Path.Combine(dir, "calls.txt");

    public void Dispose() => Directory.Delete(dir, true);

    // A worker reading the options file in dir and starting a script that writes its arguments to calls.txt.
    private Worker NewWorker(string appointments)
    {
        // CALENDAR in dir holds the appointments, and the options below name dir as
        // ServiceCalendarLocation.
        File.WriteAllText(Path.Combine(dir, "CALENDAR"), $"<Appointments>{appointments}</Appointments>");
        // The first line is a header that the reader skips. The job log goes under dir/logs, where
        // Pass reads it, and Conn A becomes the program's first argument.
        File.WriteAllText(Path.Combine(dir, "options.txt"),
            $"[Options]\n!!DefaultVDMLogsDirectory!!{dir}/logs\n!!ServiceCalendarLocation!!{dir}\n!!ServiceDefaultConnection!!Conn A\n!!SchedulerUseSQL!!False\n");
        var script = Path.Combine(dir, "program.sh");
        // printf puts each argument on its own line, and > overwrites the file, so only the latest
        // start's arguments remain.
        File.WriteAllText(script, $"#!/bin/sh\nprintf '%s\\n' \"$@\" > {Calls}\n");
        // File.SetUnixFileMode throws on Windows, so these tests need a Unix system.
        File.SetUnixFileMode(script, UnixFileMode.UserRead | UnixFileMode.UserWrite | UnixFileMode.UserExecute);
        var config = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?>
        {
            ["OPTIONS"] = Path.Combine(dir, "options.txt"),
            ["Name"] = script,
        }).Build();
        return new Worker(NullLogger<Worker>.Instance, config);
    }

    /// <summary>
    /// Picks the method by name and by the runtime types of the arguments, so no argument may be
    /// null and each must match its parameter's type exactly; with no match, GetMethod gives null
    /// and the call throws NullReferenceException.
    /// </summary>
    private static object? Call(object? target, string name, params object?[] args) =>
        typeof(Worker).GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static, args.Select(a => a!.GetType()).ToArray())!.Invoke(target, args);

    // One minute pass as ExecuteAsync runs it; returns the job log.
    private string Pass(Worker worker)
    {
        // LoadSettings must run first, so the check sees the options file's values.
        Call(worker, "LoadSettings");
        ((Task)Call(worker, "RunSchedulerCheckAsync", CancellationToken.None)!).Wait();
        // Throws if the pass made no logs folder or wrote no file into it; the folder is new for
        // each test.
        return File.ReadAllText(Directory.GetFiles(Path.Combine(dir, "logs"))[0]);
    }

    /// <summary>
    /// Type 4 with Periodicity 1 repeats every minute from 1 January 2026, so every later minute
    /// holds an occurrence.
    /// </summary>
    private const string EveryMinute = "<RecurrenceInfo Start=\"01/01/2026 00:00:00\" Type=\"4\" Periodicity=\"1\" />";

    [Fact]
    public void APassStartsTheProgramForTheDueAppointment()
    {
        var worker = NewWorker($"<Appointment Id=\"1\" Type=\"1\" StartDate=\"01/01/2026 00:00:00\" EndDate=\"01/01/2026 00:00:30\" DataFieldOne=\"Job1\">{EveryMinute}</Appointment>" +
                               "<Appointment Id=\"2\" Type=\"0\" StartDate=\"01/01/2020 10:00:00\" EndDate=\"01/01/2020 10:10:00\" DataFieldOne=\"Job2\" />");
        // Appointment 2 is a single one in 2020, so only appointment 1 falls in the current
        // minute.
        Assert.Contains("Schedules detected to run", Pass(worker));
        // The script may finish after the pass returns, so this waits up to about ten seconds, 100
        // times 100 ms, for calls.txt.
        for (var i = 0; i < 100 && !File.Exists(Calls); i++) Thread.Sleep(100);
        var args = File.ReadAllLines(Calls);
        Assert.Equal(new[] { "Conn A", "AS", "SERVICE" }, args[..3]);
        // The fourth argument must parse, in the current culture, as a time with zero seconds
        // within two minutes of now, which is the start of the pass's minute.
        Assert.True(DateTime.TryParse(args[3], out var minute) && minute.Second == 0 && (DateTime.Now - minute).TotalMinutes < 2);
    }

    /// <summary>
    /// Each case adds attributes to an every-minute appointment, with {0} becoming the current
    /// time, and checks whether the pass reports a job to run.
    /// </summary>
    [Theory]
    [InlineData(" DataFieldThree=\"{0}\"", false)]                        // already ran in this occurrence
    [InlineData(" DataFieldFive=\"true\"", false)]                         // still running
    [InlineData(" Type=\"4\"", false)]                                     // deleted occurrence
    [InlineData(" DataFieldOne=\"\" DataFieldFour='[\"a||b||c||d||{0}\"]'", true)] // a failed job waits, no job name needed
    public void DueJobDecisions(string extra, bool starts)
    {
        while (DateTime.Now.Second >= 58) Thread.Sleep(500); // the pass must see the same minute
        var now = DateTime.Now.ToString("s");
        var attributes = string.Format(extra, now);
        // Type="1" is added only when the case brings no Type, since an XML element can't repeat
        // an attribute; the next line drops DataFieldOne="Job1" for the same reason.
        var element = $"<Appointment Id=\"1\" {(attributes.Contains("Type=") ? "" : "Type=\"1\" ")}StartDate=\"01/01/2026 00:00:00\" EndDate=\"01/01/2026 00:00:59\" DataFieldOne=\"Job1\"{attributes}>{EveryMinute}</Appointment>";
        if (attributes.Contains("DataFieldOne=\"\"")) element = element.Replace(" DataFieldOne=\"Job1\"", "");
        Assert.Equal(starts, Pass(NewWorker(element)).Contains("Schedules detected to run"));
    }

    /// <summary>
    /// WeekDays is a bit set, as the cases show: Monday 2, Tuesday 4, Wednesday 8, Thursday 16 and
    /// Friday 32, so 10 = 2 + 8 is Monday and Wednesday and 62 is Monday to Friday. Every other
    /// week from Monday 5 January skips the 12th, and the last Friday of April 2026 is the 24th,
    /// since the 30th is a Thursday.
    /// </summary>
    [Theory]
    [InlineData("", "2026-01-05 09:30", true)]                                       // a single appointment
    [InlineData("", "2026-01-05 09:31", false)]
    [InlineData("Type=\"0\"", "2026-03-10 09:30", true)]                             // daily
    [InlineData("Type=\"0\"", "2026-03-10 09:31", false)]
    [InlineData("Type=\"0\" WeekDays=\"62\"", "2026-03-07 09:30", false)]            // daily on work days, a Saturday
    [InlineData("Type=\"1\" WeekDays=\"10\"", "2026-03-11 09:30", true)]             // weekly Monday and Wednesday
    [InlineData("Type=\"1\" WeekDays=\"10\"", "2026-03-12 09:30", false)]
    [InlineData("Type=\"1\" WeekDays=\"2\" Periodicity=\"2\"", "2026-01-12 09:30", false)] // every other week
    [InlineData("Type=\"2\" DayNumber=\"15\"", "2026-04-15 09:30", true)]            // monthly on the 15th
    [InlineData("Type=\"2\" DayNumber=\"15\"", "2026-04-16 09:30", false)]
    [InlineData("Type=\"2\" WeekOfMonth=\"5\" WeekDays=\"32\"", "2026-04-24 09:30", true)] // the last Friday
    [InlineData("Type=\"2\" DayNumber=\"15\" Range=\"1\" OccurrenceCount=\"3\"", "2026-03-15 09:30", true)]  // monthly 3 times
    [InlineData("Type=\"2\" DayNumber=\"15\" Range=\"1\" OccurrenceCount=\"3\"", "2026-07-15 09:30", false)]
    [InlineData("Type=\"3\" Month=\"7\" DayNumber=\"4\"", "2027-07-04 09:30", true)] // yearly
    [InlineData("Type=\"3\" Month=\"7\" DayNumber=\"4\"", "2027-08-04 09:30", false)]
    [InlineData("Type=\"4\" Periodicity=\"15\"", "2026-01-05 10:00", true)]           // every 15 minutes
    [InlineData("Type=\"4\" Periodicity=\"15\"", "2026-01-05 10:05", false)]
    [InlineData("Type=\"5\" Periodicity=\"2\"", "2026-01-05 13:30", true)]            // every 2 hours
    [InlineData("Type=\"5\" Periodicity=\"2\"", "2026-01-05 12:30", false)]
    [InlineData("Type=\"0\" Range=\"1\" OccurrenceCount=\"3\"", "2026-01-07 09:30", true)]  // 3 times
    [InlineData("Type=\"0\" Range=\"1\" OccurrenceCount=\"3\"", "2026-01-08 09:30", false)]
    [InlineData("Type=\"0\" Range=\"2\" End=\"01/10/2026 09:30:00\"", "2026-01-11 09:30", false)] // until a date
    public void RecurrenceDecisions(string rule, string window, bool due)
    {
        // Counts and periods run from this Monday. Three monthly times on the 15th end in March,
        // so July is not due, and every two hours gives 11:30 and 13:30 but not 12:30.
        var start = new DateTime(2026, 1, 5, 9, 30, 0); // a Monday
        // With no rule, the appointment is a single one that is due only in the window holding its
        // start, so 09:30 is due and 09:31 is not.
        var appointment = new SchedulerAppointmentRecord
        {
            StartDate = start, EndDate = start.AddSeconds(30),
            RecurrenceInfoXml = rule == "" ? null : $"<RecurrenceInfo Start=\"01/05/2026 09:30:00\" {rule} />",
        };
        var from = DateTime.Parse(window);
        // The window is the one minute from the given time. Invoke needs a slot for each
        // parameter, so the last two get null.
        var args = new object?[] { appointment, from, from.AddMinutes(1), null, null };
        var method = typeof(Worker).GetMethod("AppointmentOccursInWindow", BindingFlags.NonPublic | BindingFlags.Static)!;
        Assert.Equal(due, (bool)method.Invoke(null, args)!);
    }

    [Fact]
    public void OptionsFileIsReadUntilABadValue()
    {
        var worker = NewWorker("");
        // The first line is skipped as a header, and %HOME% is filled in from the environment. A
        // line without the !!Key!! form is passed over, since SchedulerSQLDatabase after it still
        // lands in SchedulerConnection, and yes, which is not a boolean, stops reading.
        File.WriteAllText(Path.Combine(dir, "options.txt"),
            "!!SchedulerUseSQL!!True\n!!ServiceCalendarLocation!!%HOME%/cal\nnot a setting\n!!SchedulerSQLDatabase!!Sched\n!!SchedulerUseSQL!!yes\n!!ServiceDefaultConnection!!Late\n");
        var settings = new AutoScheduler.Models.Settings();
        worker.LoadSettingsOptions(settings, Path.Combine(dir, "options.txt"));
        Assert.False(settings.SchedulerUseSQL);                 // the first line is the header
        Assert.Equal(Environment.GetEnvironmentVariable("HOME") + "/cal", settings.ServiceCalendarLocation);
        Assert.Equal("Sched", settings.SchedulerConnection);
        Assert.NotEqual("Late", settings.ServiceDefaultConnection); // reading stopped at "yes"
    }

    [Fact]
    public void CustomFieldsRoundTripAsJsonAndReadTheOldBinaryForm()
    {
        var dates = new List<DateTime> { new(2026, 1, 5, 9, 30, 0) };
        Assert.Equal(dates, SchedulerCustomFieldReader.ReadCustomField<List<DateTime>>(SchedulerCustomFieldWriter.WriteCustomField(dates)));
        Assert.Equal("Job1", SchedulerCustomFieldReader.ReadString(Encoding.UTF8.GetBytes("Job1")));
        // A List<string> { "Job1", "Job2" } as the old service wrote it with BinaryFormatter.
        var legacy = Convert.FromBase64String("AAEAAAD/////AQAAAAAAAAAEAQAAAH9TeXN0ZW0uQ29sbGVjdGlvbnMuR2VuZXJpYy5MaXN0YDFbW1N5c3RlbS5TdHJpbmcsIG1zY29ybGliLCBWZXJzaW9uPTQuMC4wLjAsIEN1bHR1cmU9bmV1dHJhbCwgUHVibGljS2V5VG9rZW49Yjc3YTVjNTYxOTM0ZTA4OV1dAwAAAAZfaXRlbXMFX3NpemUIX3ZlcnNpb24GAAAICAkCAAAAAgAAAAIAAAARAgAAAAQAAAAGAwAAAARKb2IxBgQAAAAESm9iMg0CCw==");
        // The old binary payload is recognised, and reading it gives the list's two strings.
        Assert.True(SchedulerCustomFieldReader.IsLegacyBinaryPayload(legacy));
        Assert.Equal(new[] { "Job1", "Job2" }, SchedulerCustomFieldReader.ReadCustomField<List<string>>(legacy));
        // Bytes in neither form give null, not an exception.
        Assert.Null(SchedulerCustomFieldReader.ReadCustomField<List<string>>(new byte[] { 1, 2, 3 }));
    }

    [Fact]
    public void AStringInTheOldBinaryFormReadsAsItsText()
    {
        // The string "Job1" as the old service wrote it with BinaryFormatter.
        var legacy = Convert.FromBase64String("AAEAAAD/////AQAAAAAAAAAGAQAAAARKb2IxCw==");
        // ReadString also reads a single string in the old binary form.
        Assert.Equal("Job1", SchedulerCustomFieldReader.ReadString(legacy));
    }
}
