/*
 * These tests run the ServiceInstaller apphost as a child process with HOME set to a temporary
 * directory and SERVICE_TABLE pointing at services.tsv inside it, so the service table and desktop
 * shortcut land where the test can inspect them. The install test checks which service files are
 * copied into CommonApplicationData, the values rewritten in appsettings.json, the row added to
 * the table and the shortcut. It then uninstalls and checks that they are removed.
 * CustomParameters.Parse is tested directly, and a missing required argument must give exit code 1
 * with a message on stderr.
 */
using System.Diagnostics;
using System.Text.Json;
using ServiceInstaller_Net;
using Xunit;

public class ServiceInstallerTests
{
    // Runs the installer as its command line does (the apphost, with sc.exe beside it); returns the exit code and stderr.
    private static (int Code, string Err) Run(string home, params string[] args)
    {
        var psi = new ProcessStartInfo(Path.Combine(AppContext.BaseDirectory, "ServiceInstaller")) { RedirectStandardError = true, RedirectStandardOutput = true };
        foreach (var a in args) psi.ArgumentList.Add(a);
        psi.Environment["HOME"] = home;
        psi.Environment["SERVICE_TABLE"] = Path.Combine(home, "services.tsv");
        using var p = Process.Start(psi)!;
        // Stderr is read to the end before WaitForExit so the caller can check the error message.
        string err = p.StandardError.ReadToEnd();
        p.WaitForExit();
        return (p.ExitCode, err);
    }

    [Fact]
    public void InstallThenUninstall_CopiesFilesWritesSettingsAndKeepsTheServiceTable()
    {
        string tmp = Directory.CreateTempSubdirectory().FullName;
        // The GUID in "N" format, 32 hex digits, makes the CommonApplicationData folder unique to
        // this run; that folder is outside tmp, so the finally block deletes it separately.
        string app = "InstallerTest " + Guid.NewGuid().ToString("N");
        string appData = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), app);
        string table = Path.Combine(tmp, "services.tsv");
        Directory.CreateDirectory(Path.Combine(tmp, "Desktop"));
        string target = Path.Combine(tmp, "app");
        Directory.CreateDirectory(Path.Combine(target, "Service"));
        // Other.txt is a decoy: the assertion below expects only the other three files to be
        // copied.
        foreach (var f in new[] { "AutoScheduler.exe", "appsettings.json", "Microsoft.Data.SqlClient.SNI.dll", "Other.txt" })
            File.WriteAllText(Path.Combine(target, "Service", f), f);
        try
        {
            Assert.Equal(0, Run(tmp, "/TargetDirectory=" + target, "/AppName=" + app).Code);

            string service = Path.Combine(appData, "Service");
            Assert.Equal(new[] { "AutoScheduler.exe", "Microsoft.Data.SqlClient.SNI.dll", "appsettings.json" },
                Directory.GetFiles(service).Select(Path.GetFileName).Order(StringComparer.Ordinal));
            using var json = JsonDocument.Parse(File.ReadAllText(Path.Combine(service, "appsettings.json")));
            Assert.Equal(Path.Combine(appData, "SERVICEOPTIONS"), json.RootElement.GetProperty("OPTIONS").GetString());
            Assert.Equal(Path.Combine(target, "BRATAREX.exe"), json.RootElement.GetProperty("Name").GetString());
            Assert.Equal(app + " Scheduler Service", json.RootElement.GetProperty("Service").GetProperty("Name").GetString());
            // A table row is the service name, a tab, "Running", a tab and the quoted exe path,
            // followed by further tab-separated fields.
            Assert.StartsWith(app + " Scheduler Service\tRunning\t\"" + Path.Combine(service, "AutoScheduler.exe") + "\"\t", File.ReadAllText(table));
            Assert.True(File.Exists(Path.Combine(tmp, "Desktop", app + ".lnk")));

            Assert.Equal(0, Run(tmp, "/TargetDirectory=" + target, "/AppName=" + app, "/Mode=Uninstall").Code);
            // Uninstall empties the table file rather than deleting it.
            Assert.Equal("", File.ReadAllText(table));
            Assert.False(Directory.Exists(service));
            Assert.False(File.Exists(Path.Combine(tmp, "Desktop", app + ".lnk")));
        }
        finally
        {
            if (Directory.Exists(appData)) Directory.Delete(appData, true);
            Directory.Delete(tmp, true);
        }
    }

    [Fact]
    public void Parse_TakesSlashAndDashKeysAndStripsQuotes()
    {
        // Keys match with either a / or a - prefix and regardless of case; surrounding quotes are
        // stripped, "-All=1" sets AllUsers, the bare "stray" argument leaves the other values
        // alone, and Mode defaults to "Install".
        var p = CustomParameters.Parse(new[] { "/TargetDirectory=C:\\App", "-appname=\"Elreria Reports\"", "-All=1", "/Phone=5", "stray" });
        Assert.Equal(("C:\\App", "Elreria Reports", true, "5", "Install"), (p.TargetDirectory, p.AppName, p.AllUsers, p.Phone, p.Mode));
    }

    [Theory]
    [InlineData("/AppName=A", "TargetDirectory is required.")]
    [InlineData("/TargetDirectory=/tmp", "AppName is required.")]
    public void MissingRequiredParameter_ExitsWithOneAndTellsStderr(string arg, string message)
    {
        // Each case supplies only one of the two required keys.
        var (code, err) = Run(Path.GetTempPath(), arg);
        Assert.Equal(1, code);
        Assert.Contains(message, err);
    }
}
