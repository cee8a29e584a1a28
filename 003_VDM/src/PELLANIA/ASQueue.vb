' Two first-in-first-out queues, one of ASQueueJob items and one of strings, each dequeued by
' taking and removing index 0. Jobs marked for a separate session, when not already in one, are
' launched as a new process and counted once per schedule. Dequeuing then continues while
' Session.SchedulerQueue holds jobs.
Option Compare Text

Imports PELLANIA
Imports System.Windows.Forms
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.Utils

Namespace PELLANIA
Public Class ASQueue
    Private _Jobs As New List(Of ASQueueJob)
    Public Property Jobs() As List(Of ASQueueJob)
        Get
            Return _Jobs
        End Get
        Set(ByVal value As List(Of ASQueueJob))
            _Jobs = value
        End Set
    End Property
    Public Function NextJob()
        ' An empty list throws here, so callers must check the count first.
        Dim NextQueueJob As ASQueueJob = _Jobs.Item(0)
        _Jobs.RemoveAt(0)
        If NextQueueJob.Job.SeparateSession = True And Session.SS = False Then
            RunSS(NextQueueJob)
            ' Counts each schedule in ServiceUse.SchedulesRan only the first time it runs.
            If Session.SchedulesThatRan.Contains(NextQueueJob.Schedule) = False Then
                ServiceUse.SchedulesRan += 1
                Session.SchedulesThatRan.Add(NextQueueJob.Schedule)
            End If
            If Session.SchedulerQueue.Jobs.Count > 0 Then
                NextQueueJob = DirectCast(NextJob(), ASQueueJob)
            Else
                ' Nothing means every remaining job was sent off to a separate session.
                NextQueueJob = Nothing
            End If
        End If
        Return NextQueueJob
    End Function
    Public Sub RunSS(ByVal Job As ASQueueJob)
        Try
            Dim parts() As String = Split(Application.ExecutablePath, "\")
            Dim ExeFile As String = parts(parts.Count - 1)
            ' Relaunches the running executable with seven quoted arguments, two of them empty, so
            ' values containing spaces stay whole.
            Dim pi1 = Process.Start(Application.StartupPath & "\" & ExeFile, Chr(34) & Job.Job.ConnectionProfileName & Chr(34) & " " & Chr(34) & Job.Job.JobName & Chr(34) & " " & Chr(34) & Job.Job.SSJobName & Chr(34) & " " & Chr(34) & Job.Job.View & Chr(34) & " " & Chr(34) & Chr(34) & " " & Chr(34) & Chr(34) & " " & Chr(34) & Session.ServiceProcess & Chr(34))
            ' Disposing only frees this handle; the started process keeps running.
            If pi1 IsNot Nothing Then pi1.Dispose()
        Catch ex As Exception

        End Try
    End Sub
End Class

Public Class VoVQueue
    Private _Jobs As New List(Of String)
    Public Property Jobs() As List(Of String)
        Get
            Return _Jobs
        End Get
        Set(ByVal value As List(Of String))
            _Jobs = value
        End Set
    End Property
    Public Function NextJob()
        Dim NextItem As String = _Jobs.Item(0)
        _Jobs.RemoveAt(0)
        Return NextItem
    End Function
End Class
End Namespace
