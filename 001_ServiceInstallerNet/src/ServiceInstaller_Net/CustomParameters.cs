/*
 * Turns command-line arguments of the form /KEY=value or -KEY=value into a settings object for the
 * installer runner. Keys match case-insensitively, unknown keys and arguments without an equals
 * sign are ignored, and a repeated key keeps its last value. Only TargetDirectory and AppName are
 * required; registration fields stay empty unless given.
 */
namespace ServiceInstaller_Net
{
    public sealed class CustomParameters
    {
        public string TargetDirectory { get; set; } = string.Empty;
        public string AppName { get; set; } = string.Empty;
        public string OptionsFile { get; set; } = string.Empty;

        public string LicType { get; set; } = string.Empty;
        public string CompanyID { get; set; } = string.Empty;
        public string RegistrationPassword { get; set; } = string.Empty;
        public string LicKey { get; set; } = string.Empty;
        public string Email { get; set; } = string.Empty;
        public string FirstName { get; set; } = string.Empty;
        public string LastName { get; set; } = string.Empty;
        public string Phone { get; set; } = string.Empty;
        public string Country { get; set; } = string.Empty;

        /// <summary>
        /// The runner treats any value other than Uninstall, in any letter case, as install or
        /// update, so a mistyped mode installs.
        /// </summary>
        public string Mode { get; set; } = "Install";

        /// <summary>
        /// If true, shortcuts are created on the Common Desktop (all users).
        /// If false, shortcuts are created on the current user's Desktop.
        /// </summary>
        public bool AllUsers { get; set; } = false;

        public static CustomParameters Parse(string[] args)
        {
            var p = new CustomParameters();

            foreach (var raw in args)
            {
                // TrimStart removes every leading slash and dash, so /KEY, -KEY and --KEY all give
                // the same key.
                var s = raw.TrimStart('/', '-');
                // Splitting at most once keeps later equals signs in the value, e.g.
                // /OPTIONS=C:\a=b.txt gives the value C:\a=b.txt.
                var parts = s.Split('=', 2);
                if (parts.Length != 2) continue;

                var key = parts[0];
                // Trim strips all quote characters at both ends but keeps inner quotes and
                // surrounding spaces.
                var val = parts[1].Trim('"');

                switch (key.ToUpperInvariant())
                {
                    case "TARGETDIRECTORY":
                        p.TargetDirectory = val;
                        break;
                    case "APPNAME":
                        p.AppName = val;
                        break;
                    case "ALL":
                        // Any non-blank value turns the flag on, including /ALL=false or /ALL=0; a
                        // bare /ALL has no equals sign, is skipped and leaves the flag off.
                        p.AllUsers = !string.IsNullOrWhiteSpace(val);
                        break;
                    case "OPTIONS":
                        p.OptionsFile = val;
                        break;
                    case "LICTYPE":
                        p.LicType = val;
                        break;
                    case "COMPANYID":
                        p.CompanyID = val;
                        break;
                    case "REGISTRATIONPASSWORD":
                        p.RegistrationPassword = val;
                        break;
                    case "LICKEY":
                        p.LicKey = val;
                        break;
                    case "EMAIL":
                        p.Email = val;
                        break;
                    case "FIRSTNAME":
                        p.FirstName = val;
                        break;
                    case "LASTNAME":
                        p.LastName = val;
                        break;
                    case "PHONE":
                        p.Phone = val;
                        break;
                    case "COUNTRY":
                        p.Country = val;
                        break;
                    case "MODE":
                        p.Mode = val;
                        break;
                }
            }

            // Validation runs after all arguments are read, so their order doesn't matter; a
            // missing or blank value throws ArgumentException, which Main reports with exit code
            // 1.
            if (string.IsNullOrWhiteSpace(p.TargetDirectory))
                throw new ArgumentException("TargetDirectory is required.");
            if (string.IsNullOrWhiteSpace(p.AppName))
                throw new ArgumentException("AppName is required.");

            return p;
        }
    }
}
