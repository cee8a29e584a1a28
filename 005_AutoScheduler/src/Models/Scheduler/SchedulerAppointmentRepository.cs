/*
 * Loads every row of the Appointments table into a list of SchedulerAppointmentRecord objects.
 * Each call opens a fresh SQL Server connection, and the connection is closed when the method
 * returns. Columns must be read in select-list order because the reader runs in sequential mode.
 */
using Microsoft.Data.SqlClient;

namespace AutoScheduler.Models.Scheduler;

public sealed class SchedulerAppointmentRepository
{
    private readonly string _connectionString;

    public SchedulerAppointmentRepository(string connectionString)
    {
        _connectionString = connectionString;
    }

    /// <summary>
    /// Returns an empty list when the table has no rows; the token can cancel the open, the query
    /// and each row read.
    /// </summary>
    public async Task<List<SchedulerAppointmentRecord>> GetAppointmentsAsync(CancellationToken cancellationToken = default)
    {
        var results = new List<SchedulerAppointmentRecord>();

        await using var connection = new SqlConnection(_connectionString);
        await connection.OpenAsync(cancellationToken);

        // The cast makes RecurrenceInfo arrive as nvarchar text, which the mapping below reads
        // with an as-string conversion.
        await using var command = new SqlCommand(@"    SELECT
        UniqueID,
        Type,
        StartDate,
        EndDate,
        AllDay,
        Subject,
        Description,
        Location,
        ResourceIDs,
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

        // SequentialAccess lets each column be read only once and in ordinal order, so the
        // initializer below must keep the SELECT order; reading an earlier column after a later
        // one throws.
        await using var reader = await command.ExecuteReaderAsync(
            System.Data.CommandBehavior.SequentialAccess,
            cancellationToken);

        while (await reader.ReadAsync(cancellationToken))
        {
            // GetInt32 and GetDateTime throw on a NULL in the first four columns, while the other
            // columns turn NULL into null, or into false for AllDay.
            results.Add(new SchedulerAppointmentRecord
            {
                UniqueId = reader.GetInt32(reader.GetOrdinal("UniqueID")),
                Type = reader.GetInt32(reader.GetOrdinal("Type")),
                StartDate = reader.GetDateTime(reader.GetOrdinal("StartDate")),
                EndDate = reader.GetDateTime(reader.GetOrdinal("EndDate")),
                AllDay = reader["AllDay"] is var allDay && allDay != DBNull.Value && Convert.ToBoolean(allDay),
                Subject = reader["Subject"] as string,
                Description = reader["Description"] as string,
                Location = reader["Location"] as string,
                ResourceIds = reader["ResourceIDs"],
                RecurrenceInfoXml = reader["RecurrenceInfo"] as string,
                ReminderInfo = reader["ReminderInfo"] as byte[],
                DataFieldOne = reader["DataFieldOne"] as byte[],
                DataFieldTwo = reader["DataFieldTwo"] as byte[],
                DataFieldThree = reader["DataFieldThree"] as byte[],
                DataFieldFour = reader["DataFieldFour"] as byte[],
                DataFieldFive = reader["DataFieldFive"] as byte[],
                DataFieldSix = reader["DataFieldSix"] as byte[],
                DataFieldSeven = reader["DataFieldSeven"] as byte[]
            });
        }

        return results;
    }
}
