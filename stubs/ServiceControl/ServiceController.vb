' Stands in for System.ServiceProcess.ServiceController (the Windows service control manager): the services live in a table file (SERVICE_TABLE, else ProgramData/ServiceControl/services.tsv) that sc.exe beside it writes too.
Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    Public Class ServiceController
        Implements IDisposable

        Public ReadOnly Property ServiceName As String

        Public Sub New(name As String)
            ServiceName = name
        End Sub

        ' One line a service: name, status, binPath, start type (tab separated).
        Private Shared Function TablePath() As String
            Dim p = Environment.GetEnvironmentVariable("SERVICE_TABLE")
            If String.IsNullOrEmpty(p) Then p = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ServiceControl", "services.tsv")
            Return p
        End Function

        Private Shared Function ReadTable() As List(Of String())
            If Not File.Exists(TablePath()) Then Return New List(Of String())
            Return File.ReadAllLines(TablePath()).Where(Function(l) l <> "").Select(Function(l) l.Split(ControlChars.Tab)).ToList()
        End Function

        Private Function Row(table As List(Of String())) As String()
            Dim r = table.FirstOrDefault(Function(x) String.Equals(x(0), ServiceName, StringComparison.OrdinalIgnoreCase))
            If r Is Nothing Then Throw New InvalidOperationException("Service " & ServiceName & " was not found on computer '.'.")
            Return r
        End Function

        Public Shared Function GetServices() As ServiceController()
            Return ReadTable().Select(Function(r) New ServiceController(r(0))).ToArray()
        End Function

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return CType([Enum].Parse(GetType(ServiceControllerStatus), Row(ReadTable())(1)), ServiceControllerStatus)
            End Get
        End Property

        ' Status is read from the table each time.
        Public Sub Refresh()
        End Sub

        ''' <summary>
        ''' Rewrites the row as Running at once, even if it already is; the real Start throws
        ''' InvalidOperationException for a running service and returns before the service leaves
        ''' its start-pending state.
        ''' </summary>
        Public Sub Start()
            SetStatus(ServiceControllerStatus.Running)
        End Sub

        Public Sub [Stop]()
            SetStatus(ServiceControllerStatus.Stopped)
        End Sub

        Private Sub SetStatus(s As ServiceControllerStatus)
            Dim table = ReadTable()
            Row(table)(1) = s.ToString()
            File.WriteAllLines(TablePath(), table.Select(Function(r) String.Join(ControlChars.Tab, r)))
        End Sub

        Public Sub WaitForStatus(desired As ServiceControllerStatus, timeout As TimeSpan)
            Dim deadline = DateTime.UtcNow + timeout
            While Status <> desired
                If DateTime.UtcNow >= deadline Then Throw New TimeoutException("Time out has expired and the operation has not been completed.")
                Threading.Thread.Sleep(250)
            End While
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
