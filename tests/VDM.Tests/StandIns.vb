' Starts a stand-in that the tests talk to over loopback (built with All.slnx) on a free port.
Friend Module StandIns
    Public Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = DirectCast(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' Starts the stand-in's exe (a path from the checkout's root) under mono, the port first, and waits for its first line: it listens.
    Public Function StartStandIn(exe As String, port As Integer, Optional arguments As String = "") As Process
        Dim root = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(root, "All.slnx"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        Dim standIn = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(root, exe)}"" {port} {arguments}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        standIn.StandardOutput.ReadLine()
        Return standIn
    End Function
End Module
