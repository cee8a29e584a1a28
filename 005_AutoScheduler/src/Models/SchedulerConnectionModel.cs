// The C# form of SchedulerConnectionModel.vb: the scheduler's SQL Server connection profile.
using Microsoft.Data.SqlClient;

namespace AutoScheduler.Class
{
    /// <summary>
    /// Holds the settings for one SQL Server connection next to a SqlConnection instance; every
    /// string except Name starts empty rather than null, and every flag starts false.
    /// </summary>
    public class SchedulerConnectionModel
    {
        /// <summary>
        /// Each model gets its own new SqlConnection with no connection string, and setting
        /// ConnectionString or the other fields here does not change it.
        /// </summary>
        public SqlConnection Connection { get; set; } = new();
        public string Database { get; set; } = "";
        public string Server { get; set; } = "";
        public string UserName { get; set; } = "";
        public string Password { get; set; } = "";
        public bool Trusted { get; set; }
        public string ConnectionString { get; set; } = "";
        public string Port { get; set; } = "";
        public bool TLSSSL { get; set; }
        public string Name { get; set; }
        public bool Encrypted { get; set; }
        public bool TrustServerCertificate { get; set; }
    }
}
