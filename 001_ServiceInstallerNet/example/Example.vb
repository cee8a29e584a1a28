' The installer host's part (as InstallUtil or a setup's custom action does it): ServiceInstall's Install, then Uninstall, with the Context parameters.
' Usage: ServiceInstallExample DIR [/AppName=...] [/OPTIONS=file] [/LicType=... /Country=...]
Module Example
    Function Main(args As String()) As Integer
        ' The installer joins TargetDirectory and file names without a separator, as a setup passes "[TARGETDIR]\".
        Dim target = Path.GetFullPath(args(0)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim parameters = New List(Of String) From {"/TargetDirectory=" & target}
        If Not args.Any(Function(a) a.StartsWith("/AppName=", StringComparison.OrdinalIgnoreCase)) Then parameters.Add("/AppName=Elreria Reports")
        parameters.AddRange(args.Skip(1))

        Dim installer As New ServiceInstaller.ServiceInstaller.ServiceInstall()
        ' Mono's InstallContext keeps the "/" in each key and lower-cases the values, so the host fills Parameters as .NET Framework parses them.
        installer.Context = New InstallContext(Nothing, New String() {})
        For Each p In parameters
            Dim kv = p.TrimStart("/"c, "-"c).Split({"="c}, 2)
            installer.Context.Parameters(kv(0)) = kv(1)
        Next
        Dim state As New Hashtable()
        installer.Install(state)
        Console.WriteLine("Install done: " & String.Join(" ", parameters))
        installer.Uninstall(state)
        Console.WriteLine("Uninstall done")
        Return 0
    End Function
End Module
