/*
 * Loads a scheduler database connection profile from disk, builds a SQL Server connection string
 * from it and fills a DataSet with the Appointments table through a SqlDataAdapter. The expected
 * order is LoadConnection first, which reads the profile through ReadCon and then either opens the
 * connection and creates the adapter or only sets the connection string. BuildCommands comes next
 * so the adapter can write changes back, and LoadData comes last. ReadCustomField and
 * SetCustomField convert custom field values to and from UTF-8 JSON bytes when SchedulerUseSQL is
 * on, and pass them through unchanged otherwise. Each public method catches every exception and
 * returns a default or leaves state as it was.
 */
using AutoScheduler.Class;
using Microsoft.Data.SqlClient;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace AutoScheduler.Models {
    public class SchedulerModel {
        public SchedulerConnectionModel SchedulerCon { get; set; } = new();
        public DataSet SchedulerData { get; set; } = new();
        public Settings PELLANIASettings { get; set; } = new();

        public SqlDataAdapter? AppointmentAdaptor { get; set; }
        public object? ResourceAdaptor { get; set; }

        /// <summary>
        /// Records when LoadData last ran; nothing in this class reads it.
        /// </summary>
        private DateTime _lastLoadData;

        /// <summary>
        /// Returns default for null input and for any failure. For example, with SchedulerUseSQL
        /// off, a string value read as int fails the cast, the exception is caught and the result
        /// is 0.
        /// </summary>
        public T? ReadCustomField<T>(object? value) {
            try {
                if (value is null) return default;

                if (!PELLANIASettings.SchedulerUseSQL) return (T)value;

                if (value is T typed) return typed;

                // bytes -> JSON -> object
                if (value is byte[] bytes) {
                    // A payload whose first byte is a control character (below 32) is rejected and
                    // yields default without any deserialization attempt.
                    if (bytes.Length > 0 && bytes[0] < 32) return default;

                    // Strips NUL characters from both ends so padding does not break JSON parsing.
                    var jsonText = System.Text.Encoding.UTF8.GetString(bytes).Trim('\0');
                    return JsonSerializer.Deserialize<T>(
                        jsonText,
                        new JsonSerializerOptions { PropertyNameCaseInsensitive = true }
                    );
                }

                // fallback, should never get here but just in case
                return (T)value;
            } catch {
                return default;
            }
        }

        /// <summary>
        /// Mirrors ReadCustomField. It serializes with the runtime type, so properties of derived
        /// types are written, and null properties are left out. If serialization fails, the
        /// original value is returned unchanged.
        /// </summary>
        public object? SetCustomField(object? value) {
            try {
                if (value is null) return value;

                if (PELLANIASettings.SchedulerUseSQL) {
                    var json = JsonSerializer.Serialize(
                        value,
                        value.GetType(),
                        new JsonSerializerOptions {
                            WriteIndented = false,
                            DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull
                        }
                    );
                    return System.Text.Encoding.UTF8.GetBytes(json); // for varbinary
                } else {
                    return value;
                }
            } catch {
                return value;
            }
        }

        /// <summary>
        /// Each call replaces the connection object. If opening fails, the error is swallowed, and
        /// the adapter and its RowUpdated handler are not created on this call.
        /// </summary>
        private void OpenCon() {
            SchedulerCon.Connection = new SqlConnection();

            try {
                var connectionString = BuildConnectionString();

                SchedulerCon.ConnectionString = connectionString;
                SchedulerCon.Connection.ConnectionString = connectionString;

                SchedulerCon.Connection.Open();

                AppointmentAdaptor = new SqlDataAdapter("SELECT * FROM Appointments", SchedulerCon.Connection);
                AppointmentAdaptor.RowUpdated += AppointmentDataAdapter_RowUpdated;
            } catch { }
        }

        /// <summary>
        /// Prepares the connection string without opening anything and without creating the
        /// adapter. After this path, LoadData skips the fill because AppointmentAdaptor stays null.
        /// </summary>
        private void SetCon() {
            SchedulerCon.Connection = new SqlConnection();

            try {
                var connectionString = BuildConnectionString();

                SchedulerCon.ConnectionString = connectionString;
                SchedulerCon.Connection.ConnectionString = connectionString;
            } catch { }
        }

        private string BuildConnectionString() {
            // A port is appended after a comma, so Server "db01" with Port "1433" gives the data
            // source "db01,1433".
            var style = new SqlConnectionStringBuilder {
                DataSource = string.IsNullOrEmpty(SchedulerCon.Port) ? SchedulerCon.Server : $"{SchedulerCon.Server},{SchedulerCon.Port}",
                InitialCatalog = SchedulerCon.Database,
                ConnectTimeout = 30,
                TrustServerCertificate = SchedulerCon.TrustServerCertificate,
                Encrypt = (SqlConnectionEncryptOption)SchedulerCon.Encrypted
            };

            // Trusted profiles use Windows integrated security. All others log in with the stored
            // SQL user name and password.
            if (SchedulerCon.Trusted) {
                style.IntegratedSecurity = true;
            } else {
                style.PersistSecurityInfo = false;
                style.UserID = SchedulerCon.UserName;
                style.Password = SchedulerCon.Password;
                style.PacketSize = 4096;
            }

            return style.ConnectionString;
        }

        /// <summary>
        /// After each successful inserted row, this handler queries the last identity value on the
        /// same connection and writes it into UniqueID, so the DataSet row carries the
        /// server-generated key.
        /// </summary>
        private void AppointmentDataAdapter_RowUpdated(object sender, SqlRowUpdatedEventArgs e) {
            try {
                if (e.Status == UpdateStatus.Continue && e.StatementType == StatementType.Insert) {
                    using (SqlCommand cmd = new("SELECT @@IDENTITY", SchedulerCon.Connection)) {
                        int id = Convert.ToInt32(cmd.ExecuteScalar());
                        e.Row["UniqueID"] = id;
                    }
                }
            } catch { }
        }

        /// <summary>
        /// Clears SchedulerData by assigning a new DataSet, so anyone holding the old instance
        /// keeps stale data. The finally block closes the connection even if Fill throws.
        /// </summary>
        public void LoadData(bool skipCheck) {
            try {
                _lastLoadData = DateTime.Now;

                if (SchedulerCon.Connection!.State != ConnectionState.Open) SchedulerCon.Connection!.Open();

                try {
                    SchedulerData = new();
                    AppointmentAdaptor?.Fill(SchedulerData, "Appointments");
                } finally {
                    SchedulerCon.Connection!.Close();
                }
            } catch { }
        }

        /// <summary>
        /// SqlCommandBuilder derives the statements from the adapter's SELECT. The update and
        /// delete commands need the Appointments table to expose a primary key or unique column.
        /// </summary>
        public void BuildCommands() {
            try {
                if (AppointmentAdaptor is null) return;

                SqlCommandBuilder cmdBuilder = new(AppointmentAdaptor);

                AppointmentAdaptor.InsertCommand = cmdBuilder.GetInsertCommand();
                AppointmentAdaptor.DeleteCommand = cmdBuilder.GetDeleteCommand();
                AppointmentAdaptor.UpdateCommand = cmdBuilder.GetUpdateCommand();
            } catch { }
        }

        public void LoadConnection(string name, bool openConnection) {
            try {
                SchedulerCon = new() {
                    Name = name,
                };

                ReadCon(name);

                if (openConnection) OpenCon();
                else SetCon();
            } catch { }
        }

        /// <summary>
        /// Each line of the profile is split on "!!"; the field name sits at index 1 and its
        /// encrypted value at index 2. Lines with fewer than three parts are skipped and unknown
        /// names are ignored.
        /// </summary>
        public void ReadCon(string name) {
            try {
                SchedulerCon = new();

                // Build filename
                var filename = Path.Combine(PELLANIASettings.ProfilesDirectory, "Scheduler_Connections", name + ".vdmsp");

                // Open file
                var data = File.ReadAllLines(filename);
                // The decryption password combines this machine's name with a fixed suffix.
                var MachineName = Environment.MachineName;

                var packageVersion = new Version("0.0.0.0");

                foreach (var item in data) {
                    var values = item.Split("!!");

                    if (values.Length < 3) continue;

                    switch (values[1]) {
                        case "Version":
                            // An unparsable version leaves packageVersion null. Version's
                            // less-than operator treats null as lower than any version, so such
                            // profiles count as old in the guard below.
                            _ = Version.TryParse(values[2], out var pv);
                            packageVersion = pv!;
                            break;

                        case "Server":
                            SchedulerCon.Server = DecodeItem(values[2], $"{MachineName}-XrO0VtQa*$2");
                            break;

                        case "Database":
                            SchedulerCon.Database = DecodeItem(values[2], $"{MachineName}-XrO0VtQa*$2");
                            break;

                        case "DatabaseLoginUserName":
                            SchedulerCon.UserName = DecodeItem(values[2], $"{MachineName}-XrO0VtQa*$2");
                            break;

                        case "DatabaseLoginPassword":
                            SchedulerCon.Password = DecodeItem(values[2], $"{MachineName}-XrO0VtQa*$2");
                            break;

                        case "TrustedConnection":
                            // A value that decrypts to something other than a boolean string sets
                            // the flag to false.
                            SchedulerCon.Trusted = bool.TryParse(DecodeItem(values[2], $"{MachineName}-XrO0VtQa*$2"), out var tc) && tc;
                            break;

                        case "TLSSSL":
                            SchedulerCon.TLSSSL = bool.TryParse(DecodeItem(values[2], $"{MachineName}-XrO0VtQa*$2"), out var sc) && sc;
                            break;

                        case "Encrypted":
                            _ = bool.TryParse(DecodeItem(values[2], $"{MachineName}-XrO0VtQa*$2"), out var ec);
                            SchedulerCon.Encrypted = ec;
                            break;

                        case "TrustServerCertificate":
                            _ = bool.TryParse(DecodeItem(values[2], $"{MachineName}-XrO0VtQa*$2"), out var tsc);
                            SchedulerCon.TrustServerCertificate = tsc;
                            break;

                        default:
                            break;
                    }
                }

                // --- Compatibility Guard, set any default that must be a certain way for old Connection Saves ---
                if (packageVersion < new Version("2026.1.16.0")) {
                    SchedulerCon.TrustServerCertificate = true;
                    SchedulerCon.Encrypted = true;
                }
                // ---

                // legacy support
                if (SchedulerCon.Server!.Contains(',')) {
                    // Splits a combined value such as "db01,1433" into Server "db01" and Port
                    // "1433", so BuildConnectionString does not add the port twice. If no Server
                    // line was read, Server is null, the exception is caught, and the fields
                    // already read are kept.
                    var server = SchedulerCon.Server.Split(',');

                    if (server.Length > 1) {
                        SchedulerCon.Server = server[0];
                        SchedulerCon.Port = server[1];
                    }
                }
            } catch { }
        }

        /// <summary>
        /// Creates a new cipher helper for every value and disposes it right after decrypting.
        /// </summary>
        private static string DecodeItem(string cipherText, string password) {
            using var tripleDES = new Simple3Des(password);

            return tripleDES.DecryptData(cipherText);
        }

        private static string EncodeItem(string plainText, string password) {
            using var tripleDES = new Simple3Des(password);

            return tripleDES.EncryptData(plainText);
        }
    }
}
