/*
 * Installs, updates or removes a Windows service together with its desktop shortcut, registry
 * entry, settings and registration file. Run picks uninstall or install from Mode and logs any
 * fatal error before rethrowing. An install waits for other copies of this installer to exit,
 * stops a running service and waits until its executable is unlocked, then clears and refills the
 * service folder under the common application data folder. It writes appsettings.json, creates the
 * service only if it is absent, and starts it only if it was running or is new. Progress goes to a
 * daily log file in that folder.
 */
using System.Diagnostics;
using System.Reflection;
using System.Runtime.InteropServices;
using System.ServiceProcess;
using System.Text.Json;
using Microsoft.Win32;

namespace ServiceInstaller_Net
{
    public sealed class ServiceInstallerRunner
    {
        private readonly CustomParameters _p;

        /// <summary>
        /// Only these file names, compared case-insensitively, are copied from the source Service
        /// folder; anything else there is skipped and logged.
        /// </summary>
        private static readonly HashSet<string> AllowedServiceFiles =
            new(StringComparer.OrdinalIgnoreCase)
            {
                "appsettings.json",
                "AutoScheduler.exe",
                "Microsoft.Data.SqlClient.SNI.dll"
            };

        public ServiceInstallerRunner(CustomParameters parameters)
        {
            _p = parameters;
        }

        /// <summary>
        /// The steps run in a fixed order. The service must be stopped and its executable released
        /// before the folder is cleared, and appsettings.json must be written after the copy so the
        /// generated file replaces the copied one. Any exception here propagates to Run and skips
        /// the remaining steps.
        /// </summary>
        public void RunInstallOrUpdate()
        {
            string serviceName = GetServiceName(_p.AppName);
            string iconName = GetIconName(_p.AppName);

            string appDataRoot = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                _p.AppName);

            string serviceRoot = Path.Combine(appDataRoot, "Service");
            string sourceServiceRoot = Path.Combine(_p.TargetDirectory, "Service");

            // Runs before any change so two installer instances never work on the same folder or
            // service at once; a timeout throws while nothing has been changed yet.
            WaitForOtherServiceInstallerProcesses(TimeSpan.FromMinutes(2), appDataRoot);

            Directory.CreateDirectory(appDataRoot);
            Directory.CreateDirectory(serviceRoot);

            // Deleting first means the shortcut is rebuilt from the current parameters on every
            // run.
            DeleteDesktopShortcut(_p.TargetDirectory, _p.AppName, iconName, _p.AllUsers);
            CreateDesktopShortcut(_p.TargetDirectory, _p.AppName, iconName, _p.AllUsers);

            // Runs on both install and update; a GUID already stored is kept.
            WriteInstallGuidToRegistry(_p.AppName, appDataRoot);

            bool exists = ServiceExists(serviceName);
            // Records the state before the update so the service is restarted at the end only if
            // it was running.
            bool wasRunning = false;

            if (exists)
            {
                wasRunning = IsServiceRunning(serviceName);

                if (wasRunning)
                {
                    string installedExePath = Path.Combine(serviceRoot, "AutoScheduler.exe");

                    Log(appDataRoot, "Stopping service: " + serviceName);
                    // Waiting until the executable is unlocked lets PrepareServiceFolderForCopy
                    // delete it; a stop or release timeout throws and aborts the update.
                    StopServiceAndWaitForFileRelease(
                        serviceName,
                        installedExePath,
                        TimeSpan.FromSeconds(30),
                        TimeSpan.FromSeconds(30),
                        appDataRoot);
                }
            }

            // Old files are removed first so only the allowed files remain; a file that can't be
            // deleted is logged and left in place, where the copy may overwrite it.
            PrepareServiceFolderForCopy(serviceRoot, appDataRoot);
            // Throws if the source Service folder is missing, and by then the old files have
            // already been removed.
            CopyServiceFiles(sourceServiceRoot, serviceRoot, appDataRoot);

            // Copies DLLs from the lib subfolder into TargetDirectory itself, not into the service
            // folder; failures are only logged.
            ForceCopyDlls(
                Path.Combine(_p.TargetDirectory, "lib"),
                _p.TargetDirectory,
                appDataRoot);

            // Must follow CopyServiceFiles: appsettings.json is on the allow list, and this
            // generated version has to overwrite the copied one.
            WriteWorkerAppSettings(serviceRoot, _p, appDataRoot);

            // An existing service is not re-created, so its configuration, including the
            // registered executable path, stays as it was.
            if (!exists)
            {
                Log(appDataRoot, "Creating service: " + serviceName);

                CreateService(
                    serviceName,
                    Path.Combine(serviceRoot, "AutoScheduler.exe"));
            }
            else
            {
                Log(appDataRoot, "Service already exists. Preserving credentials and registration: " + serviceName);
            }

            // The OPTIONS file is optional; a path that doesn't exist is skipped silently, and an
            // earlier copy is overwritten.
            if (!string.IsNullOrWhiteSpace(_p.OptionsFile) &&
                File.Exists(_p.OptionsFile))
            {
                string targetOptions = Path.Combine(appDataRoot, "OPTIONS");
                File.Copy(_p.OptionsFile, targetOptions, true);
                Log(appDataRoot, "Copied OPTIONS file to " + targetOptions);
            }

            // Registration.txt is written only when all eight required fields are non-blank; Phone
            // is not required.
            if (HasRegistrationData(_p))
            {
                Log(appDataRoot, "Writing registration information");
                CreateRegistration(appDataRoot, _p);
            }

            // A service that existed but was stopped stays stopped; a new one is started, and
            // StartService waits up to 30 seconds for it.
            if (wasRunning || !exists)
            {
                Log(appDataRoot, "Starting service: " + serviceName);
                StartService(serviceName, TimeSpan.FromSeconds(30));
            }
        }

        /// <summary>
        /// The stop, delete, shortcut and folder steps each have their own try/catch, so a failure
        /// is logged and later steps still run.
        /// </summary>
        private void RunUninstall()
        {
            string serviceName = GetServiceName(_p.AppName);
            string iconName = GetIconName(_p.AppName);

            string appDataRoot = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                _p.AppName);

            string serviceRoot = Path.Combine(appDataRoot, "Service");

            Log(appDataRoot, "Beginning uninstall for " + serviceName);

            if (ServiceExists(serviceName))
            {
                try
                {
                    if (IsServiceRunning(serviceName))
                    {
                        string installedExePath = Path.Combine(serviceRoot, "AutoScheduler.exe");

                        Log(appDataRoot, "Stopping service: " + serviceName);
                        StopServiceAndWaitForFileRelease(
                            serviceName,
                            installedExePath,
                            TimeSpan.FromSeconds(30),
                            TimeSpan.FromSeconds(30),
                            appDataRoot);
                    }
                }
                catch (Exception ex)
                {
                    Log(appDataRoot, "Error stopping service: " + ex.Message);
                }

                try
                {
                    DeleteService(serviceName);
                    Log(appDataRoot, "Deleted service: " + serviceName);
                    // Pauses two seconds after deletion before the service files are removed.
                    Thread.Sleep(2000);
                }
                catch (Exception ex)
                {
                    Log(appDataRoot, "Error deleting service: " + ex.Message);
                }
            }

            try
            {
                // Uses the AllUsers flag of this run, so it looks on the desktop chosen now, which
                // need not be the one used at install.
                DeleteDesktopShortcut(_p.TargetDirectory, _p.AppName, iconName, _p.AllUsers);
            }
            catch (Exception ex)
            {
                Log(appDataRoot, "Error deleting shortcut: " + ex.Message);
            }

            try
            {
                DeleteServiceFiles(serviceRoot, appDataRoot);
            }
            catch (Exception ex)
            {
                Log(appDataRoot, "Error deleting service files: " + ex.Message);
            }

            try
            {
                // Removed only when empty and without recursion, so anything DeleteServiceFiles
                // couldn't remove keeps the folder.
                if (Directory.Exists(serviceRoot) &&
                    !Directory.EnumerateFileSystemEntries(serviceRoot).Any())
                {
                    Directory.Delete(serviceRoot, false);
                    Log(appDataRoot, "Deleted folder: " + serviceRoot);
                }
            }
            catch (Exception ex)
            {
                Log(appDataRoot, "Error deleting service folder: " + ex.Message);
            }

            try
            {
                // The app folder is removed only when nothing is left in it, so a remaining file
                // such as OPTIONS or Registration.txt keeps it.
                if (Directory.Exists(appDataRoot) &&
                    !Directory.EnumerateFileSystemEntries(appDataRoot).Any())
                {
                    Directory.Delete(appDataRoot, false);
                    Log(appDataRoot, "Deleted folder: " + appDataRoot);
                }
            }
            catch (Exception ex)
            {
                Log(appDataRoot, "Error deleting app folder: " + ex.Message);
            }

            Log(appDataRoot, "Uninstall completed for " + serviceName);
        }

        /// <summary>
        /// Polls once a second for other processes with the same name and executable path and
        /// returns as soon as none remain; after the timeout it throws TimeoutException.
        /// </summary>
        private static void WaitForOtherServiceInstallerProcesses(TimeSpan timeout, string appDataRoot)
        {
            var current = Process.GetCurrentProcess();
            string currentProcessName = current.ProcessName;
            DateTime deadline = DateTime.UtcNow + timeout;

            while (DateTime.UtcNow < deadline)
            {
                try
                {
                    var others = Process.GetProcessesByName(currentProcessName)
                        .Where(p =>
                        {
                            try
                            {
                                // A process whose exit state or main module can't be read throws
                                // here and is treated as no match.
                                return p.Id != current.Id &&
                                       !p.HasExited &&
                                       string.Equals(
                                           p.MainModule?.FileName,
                                           current.MainModule?.FileName,
                                           StringComparison.OrdinalIgnoreCase);
                            }
                            catch
                            {
                                return false;
                            }
                        })
                        .ToList();

                    if (others.Count == 0)
                    {
                        Log(appDataRoot, "No other ServiceInstaller.exe processes detected.");
                        return;
                    }

                    Log(appDataRoot, $"Waiting for {others.Count} other ServiceInstaller.exe process(es) to exit.");
                }
                catch (Exception ex)
                {
                    // A failed check is logged and retried on the next pass rather than ending the
                    // wait.
                    Log(appDataRoot, "Error checking for other ServiceInstaller processes: " + ex.Message);
                }

                Thread.Sleep(1000);
            }

            throw new TimeoutException("Timed out waiting for other ServiceInstaller.exe processes to exit.");
        }

        /// <summary>
        /// Deletes the top-level files, first clearing attributes such as read-only, then deletes
        /// each subfolder recursively; each failure is logged and the rest continue.
        /// </summary>
        private static void DeleteServiceFiles(string serviceRoot, string appDataRoot)
        {
            if (!Directory.Exists(serviceRoot))
            {
                Log(appDataRoot, "Service folder does not exist: " + serviceRoot);
                return;
            }

            foreach (string file in Directory.GetFiles(serviceRoot))
            {
                try
                {
                    File.SetAttributes(file, FileAttributes.Normal);
                    File.Delete(file);
                    Log(appDataRoot, "Deleted file: " + file);
                }
                catch (Exception ex)
                {
                    Log(appDataRoot, $"Failed deleting file {file}: {ex.Message}");
                }
            }

            foreach (string dir in Directory.GetDirectories(serviceRoot))
            {
                try
                {
                    Directory.Delete(dir, true);
                    Log(appDataRoot, "Deleted directory: " + dir);
                }
                catch (Exception ex)
                {
                    Log(appDataRoot, $"Failed deleting directory {dir}: {ex.Message}");
                }
            }
        }

        /// <summary>
        /// Runs sc.exe delete and throws on a nonzero exit code; RunUninstall catches and logs
        /// that.
        /// </summary>
        private static void DeleteService(string serviceName)
        {
            var psi = new ProcessStartInfo
            {
                FileName = "sc.exe",
                ArgumentList = { "delete", serviceName },
                UseShellExecute = false,
                CreateNoWindow = true
            };

            using var p = Process.Start(psi) ?? throw new InvalidOperationException("Failed to start sc.exe.");
            p.WaitForExit();

            if (p.ExitCode != 0)
                throw new Exception($"sc.exe delete failed for {serviceName}. Exit code: {p.ExitCode}");
        }

        /// <summary>
        /// Any exception from install or uninstall is logged as FATAL ERROR and rethrown unchanged,
        /// so Main prints it and returns 1.
        /// </summary>
        public void Run()
        {
            try
            {
                RunInternal();
            }
            catch (Exception ex)
            {
                var appDataRoot = Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                    _p.AppName ?? "ServiceInstaller");

                Log(appDataRoot, "FATAL ERROR: " + ex);
                throw;
            }
        }

        private void RunInternal()
        {
            // Only Uninstall, in any letter case, selects removal; every other Mode value installs
            // or updates.
            if (string.Equals(_p.Mode, "Uninstall", StringComparison.OrdinalIgnoreCase))
            {
                RunUninstall();
                return;
            }

            RunInstallOrUpdate();
        }

        /// <summary>
        /// All eight checks must pass; one blank field skips the whole registration step without a
        /// log line.
        /// </summary>
        private static bool HasRegistrationData(CustomParameters p) =>
            !string.IsNullOrWhiteSpace(p.LicType) &&
            !string.IsNullOrWhiteSpace(p.CompanyID) &&
            !string.IsNullOrWhiteSpace(p.RegistrationPassword) &&
            !string.IsNullOrWhiteSpace(p.LicKey) &&
            !string.IsNullOrWhiteSpace(p.Email) &&
            !string.IsNullOrWhiteSpace(p.FirstName) &&
            !string.IsNullOrWhiteSpace(p.LastName) &&
            !string.IsNullOrWhiteSpace(p.Country);

        /// <summary>
        /// The switch compares case-sensitively; e.g. AppName Payroll falls to the default and
        /// gives Payroll Scheduler Service. Install and uninstall must get the same name, since the
        /// service is found by it.
        /// </summary>
        private static string GetServiceName(string appName) =>
            appName switch
            {
                "Ontario Reports" => "Ontario Reports Scheduler Service",
                "Analytics" => "Analytics Scheduler Service",
                "NorvaVel VDM" => "NorvaVel VDM Scheduler Service",
                _ => appName + " Scheduler Service"
            };

        /// <summary>
        /// Picks the icon file name under TargetDirectory for the shortcut; matching is
        /// case-sensitive, and unknown names get the default icon.
        /// </summary>
        private static string GetIconName(string appName) =>
            appName switch
            {
                "Ontario Reports" => "zaldatro_blue_white_Y37_icon.ico",
                "Analytics" => "zaldatro_blue_white_Y37_icon.ico",
                "NorvaVel VDM" => "VDM.ico",
                _ => "VDM.ico"
            };

        /// <summary>
        /// Copies only the approved service-folder files from the source
        /// service folder into the installed service folder.
        /// </summary>
        private static void CopyServiceFiles(
            string sourceServiceRoot,
            string serviceRoot,
            string appDataRoot)
        {
            if (!Directory.Exists(sourceServiceRoot))
                throw new DirectoryNotFoundException("Source service folder not found: " + sourceServiceRoot);

            // Only top-level files are considered; subfolders of the source are never copied.
            foreach (string file in Directory.GetFiles(sourceServiceRoot))
            {
                string fileName = Path.GetFileName(file);

                if (!AllowedServiceFiles.Contains(fileName))
                {
                    Log(appDataRoot, "Skipped " + fileName);
                    continue;
                }

                string dest = Path.Combine(serviceRoot, fileName);
                File.Copy(file, dest, true);
                Log(appDataRoot, "Copied " + fileName);
            }
        }

        /// <summary>
        /// Copies all top-level DLLs from sourceDir into targetDir, overwriting
        /// existing files. Failures are logged and do not stop the install.
        /// </summary>
        private static void ForceCopyDlls(
            string sourceDir,
            string targetDir,
            string appDataRoot)
        {
            try
            {
                if (!Directory.Exists(sourceDir))
                {
                    Log(appDataRoot, "ForceCopyDlls: Source directory does not exist: " + sourceDir);
                    return;
                }

                Log(appDataRoot, $"ForceCopyDlls: Copying DLLs from {sourceDir} to {targetDir}");

                // The inner catch keeps one failed file from stopping the loop; the outer one
                // covers errors while listing the folder.
                foreach (string dll in Directory.GetFiles(sourceDir, "*.dll", SearchOption.TopDirectoryOnly))
                {
                    try
                    {
                        string fileName = Path.GetFileName(dll);
                        string target = Path.Combine(targetDir, fileName);

                        File.Copy(dll, target, true);
                        Log(appDataRoot, $"ForceCopyDlls: Copied {fileName}");
                    }
                    catch (Exception ex)
                    {
                        Log(appDataRoot, $"ForceCopyDlls: Failed copying {dll} - {ex.Message}");
                    }
                }
            }
            catch (Exception ex)
            {
                Log(appDataRoot, $"ForceCopyDlls: {ex.Message}");
            }
        }

        /// <summary>
        /// Creates the folder if needed, then empties it the same way DeleteServiceFiles does;
        /// failures are logged and leave the item in place, so only folder creation or listing can
        /// throw.
        /// </summary>
        private static void PrepareServiceFolderForCopy(string serviceRoot, string appDataRoot)
        {
            Directory.CreateDirectory(serviceRoot);

            foreach (string file in Directory.GetFiles(serviceRoot))
            {
                try
                {
                    File.SetAttributes(file, FileAttributes.Normal);
                    File.Delete(file);
                    Log(appDataRoot, "Deleted old file: " + file);
                }
                catch (Exception ex)
                {
                    Log(appDataRoot, $"Failed deleting old file {file}: {ex.Message}");
                }
            }

            foreach (string dir in Directory.GetDirectories(serviceRoot))
            {
                try
                {
                    Directory.Delete(dir, true);
                    Log(appDataRoot, "Deleted old directory: " + dir);
                }
                catch (Exception ex)
                {
                    Log(appDataRoot, $"Failed deleting old directory {dir}: {ex.Message}");
                }
            }
        }

        /// <summary>
        /// Builds the file from scratch on each run, e.g. AppName Payroll gives OPTIONS =
        /// CommonApplicationData\Payroll\SERVICEOPTIONS and Service.Name = Payroll Scheduler
        /// Service, plus fixed Information log levels and the executable path under
        /// TargetDirectory.
        /// </summary>
        private static void WriteWorkerAppSettings(
            string serviceRoot,
            CustomParameters p,
            string appDataRoot)
        {
            string dest = Path.Combine(serviceRoot, "appsettings.json");

            string json = JsonSerializer.Serialize(new Dictionary<string, object>
            {
                ["Logging"] = new Dictionary<string, object>
                {
                    ["LogLevel"] = new Dictionary<string, string>
                    {
                        ["Default"] = "Information",
                        ["Microsoft.Hosting.Lifetime"] = "Information"
                    }
                },
                ["OPTIONS"] = Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                    p.AppName,
                    "SERVICEOPTIONS"),
                ["Name"] = Path.Combine(p.TargetDirectory, "BRATAREX.exe"),
                ["Service"] = new Dictionary<string, string>
                {
                    ["Name"] = GetServiceName(p.AppName)
                }
            }, new JsonSerializerOptions { WriteIndented = true });

            // WriteAllText replaces any existing file; a write failure throws and aborts the
            // install.
            File.WriteAllText(dest, json);
            Log(appDataRoot, $"Wrote appsettings.json to {dest}");
        }

        /// <summary>
        /// Compares against ServiceName, the key name, and not the display name, ignoring case.
        /// </summary>
        private static bool ServiceExists(string serviceName) =>
            ServiceController.GetServices().Any(s =>
                s.ServiceName.Equals(serviceName, StringComparison.OrdinalIgnoreCase));

        /// <summary>
        /// Returns true only for Running; pending states, missing services and any error count as
        /// not running, so such a service is not restarted after an update.
        /// </summary>
        private static bool IsServiceRunning(string serviceName)
        {
            try
            {
                using var sc = new ServiceController(serviceName);
                return sc.Status == ServiceControllerStatus.Running;
            }
            catch
            {
                return false;
            }
        }

        private static void StopServiceAndWaitForFileRelease(
            string serviceName,
            string exePath,
            TimeSpan serviceTimeout,
            TimeSpan fileTimeout,
            string appDataRoot)
        {
            using var sc = new ServiceController(serviceName);
            sc.Refresh();

            // An already stopped service skips the stop; otherwise WaitForStatus throws
            // System.ServiceProcess.TimeoutException after serviceTimeout.
            if (sc.Status != ServiceControllerStatus.Stopped)
            {
                sc.Stop();
                sc.WaitForStatus(ServiceControllerStatus.Stopped, serviceTimeout);

                Log(appDataRoot, "Service reported stopped: " + serviceName);
            }

            // Waits for the file lock as well, because a Stopped status alone doesn't show that
            // the process has released the executable.
            WaitForFileRelease(exePath, fileTimeout, appDataRoot);
        }

        private static void WaitForFileRelease(
            string filePath,
            TimeSpan timeout,
            string appDataRoot)
        {
            // Opening with ReadWrite and FileShare.None succeeds only when no other handle is
            // open. Sharing and access errors retry every 500 ms until the deadline, then it
            // throws TimeoutException.
            DateTime deadline = DateTime.UtcNow + timeout;

            while (DateTime.UtcNow < deadline)
            {
                try
                {
                    // A missing file holds no lock, so the wait ends at once.
                    if (!File.Exists(filePath))
                    {
                        Log(appDataRoot, "File no longer exists: " + filePath);
                        return;
                    }

                    using FileStream _ = new FileStream(
                        filePath,
                        FileMode.Open,
                        FileAccess.ReadWrite,
                        FileShare.None);

                    // The stream is closed as the block exits, so the check leaves no handle
                    // behind.
                    Log(appDataRoot, "File released: " + filePath);
                    return;
                }
                catch (IOException)
                {
                    Thread.Sleep(500);
                }
                catch (UnauthorizedAccessException)
                {
                    Thread.Sleep(500);
                }
            }

            throw new TimeoutException("Timed out waiting for file release: " + filePath);
        }

        /// <summary>
        /// Starts only if not already Running, then waits up to timeout and throws
        /// System.ServiceProcess.TimeoutException if Running isn't reached.
        /// </summary>
        private static void StartService(string serviceName, TimeSpan timeout)
        {
            using var sc = new ServiceController(serviceName);

            if (sc.Status != ServiceControllerStatus.Running)
            {
                sc.Start();
                sc.WaitForStatus(ServiceControllerStatus.Running, timeout);
            }
        }

        /// <summary>
        /// sc.exe takes binPath= and start= as separate tokens followed by their values. The quotes
        /// around exePath keep a path with spaces, which AppName can add, as one binary path. A
        /// nonzero exit throws, which ends the install before OPTIONS, registration and start.
        /// </summary>
        private static void CreateService(string serviceName, string exePath)
        {
            var psi = new ProcessStartInfo
            {
                FileName = "sc.exe",
                ArgumentList = { "create", serviceName, "binPath=", "\"" + exePath + "\"", "start=", "auto" },
                UseShellExecute = false,
                CreateNoWindow = true
            };

            using var p = Process.Start(psi) ?? throw new InvalidOperationException("Failed to start sc.exe.");
            p.WaitForExit();

            if (p.ExitCode != 0)
                throw new Exception($"sc.exe create failed for {serviceName}. Exit code: {p.ExitCode}");
        }

        /// <summary>
        /// Opens the 64-bit HKLM view and creates the product key if needed; a GUID is generated
        /// only when none is stored, so reinstalls keep the first one. Any error is logged and the
        /// install continues.
        /// </summary>
        private static void WriteInstallGuidToRegistry(string appName, string appDataRoot)
        {
            try
            {
                using RegistryKey baseKey =
                    RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64);

                using RegistryKey? baseProductKey =
                    baseKey.CreateSubKey(@"SOFTWARE\NorvaVel LLC\" + appName);

                if (baseProductKey?.GetValue("InstallGUID") == null)
                {
                    string guid = System.Guid.NewGuid().ToString();
                    baseProductKey?.SetValue("InstallGUID", guid);
                    Log(appDataRoot, "Generated InstallGUID: " + guid);
                }
                else
                {
                    Log(appDataRoot, "InstallGUID already exists");
                }
            }
            catch (Exception ex)
            {
                Log(appDataRoot, ex.Message);
            }
        }

        /// <summary>
        /// Removes AppName.lnk from the common or per-user desktop chosen by allUsers; a missing
        /// file and any error are ignored.
        /// </summary>
        private static void DeleteDesktopShortcut(
            string targetDirectory,
            string appName,
            string iconName,
            bool allUsers)
        {
            string desktop = allUsers
                ? Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)
                : Environment.GetFolderPath(Environment.SpecialFolder.Desktop);

            string shortcutPath = Path.Combine(desktop, appName + ".lnk");

            try
            {
                if (File.Exists(shortcutPath))
                    File.Delete(shortcutPath);
            }
            catch
            {
            }
        }

        private static void CreateDesktopShortcut(
            string targetDirectory,
            string appName,
            string iconName,
            bool allUsers)
        {
            string desktop = allUsers
                ? Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)
                : Environment.GetFolderPath(Environment.SpecialFolder.Desktop);

            string shortcutName = appName;
            // One AppName gets a different description; all others use their own name.
            string description = (appName == "Ontario Reports") ? "Analytics" : appName;

            try
            {
                // The shell object is created late-bound from a CLSID, with an assembly-qualified
                // type name as fallback, and used through dynamic calls. Any failure leaves no
                // shortcut and is not logged.
                dynamic shell = Activator.CreateInstance(
                    (Type.GetTypeFromCLSID(new System.Guid("72C24DD5-D70A-438B-8A42-98424B88AFB8")) ?? Type.GetType("IWshRuntimeLibrary.WshShell, WshShell"))!)!;

                dynamic sc = shell.CreateShortcut(Path.Combine(desktop, shortcutName + ".lnk"));
                // The shortcut targets the executable in TargetDirectory and takes its icon from
                // the same folder.
                sc.TargetPath = Path.Combine(targetDirectory, "BRATAREX.exe");
                sc.WindowStyle = 1;
                sc.Description = description;
                sc.IconLocation = Path.Combine(targetDirectory, iconName);
                sc.Save();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Overwrites Registration.txt with nine lines in a fixed order, so line position is the
        /// only field marker. Only the password is encrypted, keyed by AppName plus a fixed suffix,
        /// so decoding needs the same AppName.
        /// </summary>
        private static void CreateRegistration(string appDataRoot, CustomParameters p)
        {
            using var sw = new StreamWriter(
                Path.Combine(appDataRoot, "Registration.txt"),
                false);

            sw.WriteLine(p.LicType);
            sw.WriteLine(p.CompanyID);
            sw.WriteLine(EncodeItem(p.RegistrationPassword, p.AppName + "REGISTRATION_KEY_SUFFIX_PLACEHOLDER"));
            sw.WriteLine(p.LicKey);
            sw.WriteLine(p.Email);
            sw.WriteLine(p.FirstName);
            sw.WriteLine(p.LastName);
            sw.WriteLine(p.Phone);
            sw.WriteLine(p.Country);
        }

        /// <summary>
        /// Creates and disposes a Simple3Des for each call; the result is Base64 text.
        /// </summary>
        private static string EncodeItem(string plainText, string password)
        {
            using var crypt = new Simple3Des(password);
            return crypt.EncryptData(plainText);
        }

        /// <summary>
        /// Appends to InstallLog_yyyyMMdd.txt in appDataRoot, one file per local day, with a
        /// timestamp and the assembly version on each line. AppendAllText creates the file but not
        /// the folder, so messages logged before the folder exists are dropped. Every error is
        /// swallowed, so logging never throws.
        /// </summary>
        private static void Log(string appDataRoot, string message)
        {
            try
            {
                string? version = Assembly
                    .GetExecutingAssembly()
                    .GetName()
                    .Version?.ToString();

                File.AppendAllText(
                    Path.Combine(
                        appDataRoot,
                        $"InstallLog_{DateTime.Now:yyyyMMdd}.txt"),
                    $"{DateTime.Now} | v{version ?? "unknown"} | {message}{Environment.NewLine}");
            }
            catch
            {
            }
        }
    }
}
