''' <summary>
''' Runs the installer's Install and Uninstall in this process with InstallContext parameters set
''' directly, then checks the files written under CommonApplicationData and the desktop shortcut.
''' </summary>
Public Class ServiceInstallTests
    ' A first install (no such service) as the installer host runs it: OPTIONS, Registration.txt and the shortcut; Uninstall removes the shortcut.
    <Fact>
    Public Sub InstallThenUninstall_WritesRegistrationOptionsAndShortcut()
        Dim tmp = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(tmp)
        File.WriteAllText(Path.Combine(tmp, "OPTIONS"), "opts")
        ' A GUID in the application name keeps its data folder and desktop link from clashing with
        ' any other install.
        Dim app = "InstallTest " & Guid.NewGuid().ToString("N")
        Dim appData = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), app)
        Dim link = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), app & ".lnk")
        Dim installer As New ServiceInstaller.ServiceInstaller.ServiceInstall()
        installer.Context = New InstallContext(Nothing, New String() {})
        ' TargetDirectory ends in "/" because the expected shortcut target is this text followed
        ' directly by BRATAREX.exe.
        Dim parameters As New Dictionary(Of String, String) From {{"TargetDirectory", tmp & "/"}, {"AppName", app}, {"OPTIONS", Path.Combine(tmp, "OPTIONS")},
            {"LicType", "Pro"}, {"CompanyID", "C1"}, {"RegistrationPassword", "secret"}, {"LicKey", "K1"}, {"Email", "a@b.c"}, {"FirstName", "A"}, {"LastName", "B"}, {"Country", "US"}}
        For Each kv In parameters
            installer.Context.Parameters(kv.Key) = kv.Value
        Next
        Try
            Dim state As New Hashtable()
            installer.Install(state)
            Assert.Equal("opts", File.ReadAllText(Path.Combine(appData, "OPTIONS")))
            Dim reg = File.ReadAllLines(Path.Combine(appData, "Registration.txt"))
            ' Index 2 holds the encoded password and is checked on the next line; the other eight
            ' lines are compared in order, with an empty line between last name and country.
            Assert.Equal({"Pro", "C1", "K1", "a@b.c", "A", "B", "", "US"}, reg.Take(2).Concat(reg.Skip(3)))
            Assert.Equal("secret", installer.DecodeItem(reg(2), app & "<REGISTRATION-KEY-SUFFIX>"))
            ' The link is read as text lines, which works because the WshShell stub saves a
            ' shortcut as "Name=value" lines.
            Assert.Contains("TargetPath=" & tmp & "/BRATAREX.exe", File.ReadAllLines(link))

            ' Uninstall gets the same state Hashtable that Install filled.
            installer.Uninstall(state)
            Assert.False(File.Exists(link))
        Finally
            If Directory.Exists(appData) Then Directory.Delete(appData, True)
            Directory.Delete(tmp, True)
        End Try
    End Sub
End Class
