/*
 * Carries one Appointments row as the repository reads it; nullable strings and byte arrays
 * receive null where the database column was NULL.
 */
namespace AutoScheduler.Models.Scheduler;

public sealed class SchedulerAppointmentRecord
{
    public int UniqueId { get; set; }

    public int Type { get; set; }

    public DateTime StartDate { get; set; }

    public DateTime EndDate { get; set; }

    public bool AllDay { get; set; }

    public string? Subject { get; set; }

    public string? Description { get; set; }

    public string? Location { get; set; }

    /// <summary>
    /// Holds the raw reader value untyped, so a NULL column arrives here as DBNull.Value rather
    /// than null.
    /// </summary>
    public object? ResourceIds { get; set; }

    public string? RecurrenceInfoXml { get; set; }

    public byte[]? ReminderInfo { get; set; }

    public byte[]? DataFieldOne { get; set; }

    public byte[]? DataFieldTwo { get; set; }

    public byte[]? DataFieldThree { get; set; }

    public byte[]? DataFieldFour { get; set; }

    public byte[]? DataFieldFive { get; set; }

    public byte[]? DataFieldSix { get; set; }

    public byte[]? DataFieldSeven { get; set; }
}
